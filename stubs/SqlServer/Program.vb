' Stand-in for SQL Server, which does not run here: it listens on 127.0.0.1, speaks the part of TDS that
' Mono's System.Data.SqlClient sends for this project's calls (PRELOGIN without encryption, LOGIN7 with
' any login, SQL batches, and sp_executesql RPCs with uniqueidentifier, smallint and nvarchar
' parameters) and hands each statement to SQLite.
' Usage: SqlServer PORT DATABASE-FILE    A new database file gets the schema of src/MCMain.sql.
Module Program
    Private Db As SqliteConnection
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const DoneToken As Byte = &HFD, DoneProc As Byte = &HFE, DoneInProc As Byte = &HFF

    Sub Main(args As String())
        Dim isNew = Not File.Exists(args(1))
        Db = New SqliteConnection("Data Source=" & args(1))
        Db.Open()
        If isNew Then
            Using schema As New SqliteCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "MCMain.sql")), Db)
                schema.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1,{args(0)} with {args(1)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Threading.Tasks.Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim data = Receive(stream, type)
                    Select Case type
                        Case &H12 ' PRELOGIN: option ENCRYPTION (offset 6, length 1) = not supported
                            Send(stream, {1, 0, 6, 0, 1, &HFF, 2})
                        Case &H10 ' LOGIN7
                            Send(stream, Reply(Sub(w)
                                                   Token(w, &HE3, Sub(b) ' ENVCHANGE: collation
                                                                      b.Write(New Byte() {7, 5})
                                                                      b.Write(Collation)
                                                                      b.Write(CByte(0))
                                                                  End Sub)
                                                   Token(w, &HAD, Sub(b) ' LOGINACK
                                                                      b.Write(New Byte() {1, &H74, 0, 0, 4})
                                                                      BVarChar(b, "SQL Server stand-in")
                                                                      b.Write(New Byte() {15, 0, 0, 0})
                                                                  End Sub)
                                                   Done(w, DoneToken, 0, 0)
                                               End Sub))
                        Case &H1 ' SQL batch, after ALL_HEADERS
                            Dim skip = BitConverter.ToInt32(data, 0)
                            Send(stream, Run(Encoding.Unicode.GetString(data, skip, data.Length - skip), New List(Of SqliteParameter), False))
                        Case &H3 ' RPC
                            Send(stream, Rpc(data))
                    End Select
                Loop
            Catch ex As EndOfStreamException
            End Try
        End Using
    End Sub

    ''' <summary>Reads one message's packets; returns their bodies joined and sets its type.</summary>
    Private Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ''' <summary>Sends a reply in packets of at most 4096 bytes.</summary>
    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0, packet = 1
        Do
            Dim n = Math.Min(4088, payload.Length - offset)
            Dim last = If(offset + n = payload.Length, 1, 0)
            stream.Write(New Byte() {4, last, (n + 8) >> 8, (n + 8) And &HFF, 0, 0, packet And &HFF, 0})
            stream.Write(payload, offset, n)
            offset += n
            packet += 1
        Loop Until offset = payload.Length
    End Sub

    Private Function Reply(write As Action(Of BinaryWriter)) As Byte()
        Dim ms As New MemoryStream
        write(New BinaryWriter(ms))
        Return ms.ToArray()
    End Function

    ''' <summary>Writes a token of the given type with a 2-byte length before its body.</summary>
    Private Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim bytes = Reply(body)
        w.Write(type)
        w.Write(CUShort(bytes.Length))
        w.Write(bytes)
    End Sub

    Private Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Done(w As BinaryWriter, type As Byte, status As UShort, count As Long)
        w.Write(type)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    ''' <summary>Runs sp_executesql: the statement, its declarations, then its named parameters.</summary>
    Private Function Rpc(data As Byte()) As Byte()
        Dim p = BitConverter.ToInt32(data, 0) + 6 ' ALL_HEADERS, then &HFFFF, ProcID 10 and option flags
        Dim values As New List(Of SqliteParameter)
        While p < data.Length
            Dim name = Encoding.Unicode.GetString(data, p + 1, data(p) * 2)
            p += data(p) * 2 + 2 ' name, then status
            Dim type = data(p)
            Dim value As Object = DBNull.Value
            If type = &HE7 Then ' nvarchar: max length, collation, length (&HFFFF for NULL), UTF-16
                Dim n = BitConverter.ToUInt16(data, p + 8)
                p += 10
                If n <> &HFFFF Then
                    value = Encoding.Unicode.GetString(data, p, n)
                    p += n
                End If
            Else ' uniqueidentifier (&H24) or smallint (&H26): max length, length (0 for NULL), bytes
                Dim n = data(p + 2)
                Dim raw = data.Skip(p + 3).Take(n).ToArray()
                p += 3 + n
                If n > 0 AndAlso type = &H24 Then value = New Guid(raw)
                If n > 0 AndAlso type = &H26 Then value = BitConverter.ToInt16(raw, 0)
            End If
            values.Add(New SqliteParameter(name, value))
        End While
        Return Run(CStr(values(0).Value), values.Skip(2).ToList(), True)
    End Function

    ''' <summary>
    ''' Runs one statement and replies with its rows or its row count, or with an ERROR token carrying
    ''' SQLite's message, so that the client raises a SqlException.
    ''' </summary>
    Private Function Run(sql As String, parameters As List(Of SqliteParameter), isRpc As Boolean) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        Try
            SyncLock Db
                Using cmd As New SqliteCommand(sql, Db)
                    cmd.Parameters.AddRange(parameters)
                    Using reader = cmd.ExecuteReader()
                        Dim count = If(reader.FieldCount > 0, WriteRows(w, reader), reader.RecordsAffected)
                        Done(w, If(isRpc, DoneInProc, DoneToken), If(isRpc, &H11US, &H10US), count)
                    End Using
                End Using
            End SyncLock
        Catch ex As SqliteException
            ms.SetLength(0)
            Token(w, &HAA, Sub(b)
                               b.Write(50000)
                               b.Write(New Byte() {1, 16})
                               b.Write(CUShort(ex.Message.Length))
                               b.Write(Encoding.Unicode.GetBytes(ex.Message))
                               BVarChar(b, "SQLite")
                               BVarChar(b, "")
                               b.Write(1)
                           End Sub)
            Done(w, If(isRpc, DoneProc, DoneToken), 2, 0)
            Return ms.ToArray()
        End Try
        If isRpc Then
            w.Write(CByte(&H79)) ' RETURNSTATUS 0
            w.Write(0)
            Done(w, DoneProc, 0, 0)
        End If
        Return ms.ToArray()
    End Function

    ''' <summary>Writes COLMETADATA by the columns' declared types, then a ROW token a row; returns the row count.</summary>
    Private Function WriteRows(w As BinaryWriter, reader As SqliteDataReader) As Integer
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim declared = reader.GetDataTypeName(i).ToLowerInvariant()
            types(i) = If(declared.StartsWith("uniqueidentifier"), &H24, If(declared.StartsWith("smallint"), &H26, &HE7))
            w.Write(0) ' user type
            w.Write(CUShort(9)) ' nullable, updatable
            w.Write(types(i))
            If types(i) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(Collation)
            Else
                w.Write(CByte(If(types(i) = &H24, 16, 2)))
            End If
            BVarChar(w, reader.GetName(i))
        Next
        Dim count = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                Dim isNull = reader.IsDBNull(i)
                If types(i) = &HE7 Then
                    Dim text = If(isNull, Nothing, Encoding.Unicode.GetBytes(reader.GetString(i)))
                    w.Write(If(isNull, &HFFFFUS, CUShort(text.Length)))
                    If Not isNull Then w.Write(text)
                ElseIf isNull Then
                    w.Write(CByte(0))
                ElseIf types(i) = &H24 Then
                    w.Write(CByte(16))
                    w.Write(reader.GetGuid(i).ToByteArray())
                Else
                    w.Write(CByte(2))
                    w.Write(reader.GetInt16(i))
                End If
            Next
            count += 1
        End While
        Return count
    End Function
End Module
