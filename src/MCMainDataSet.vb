''' <summary>The tables of the MCMain database that the dialog uses: QuickAssign.</summary>
Public Class MCMainDataSet
    Inherits DataSet
    ''' <summary>
    ''' The same DataTable is added to Tables in the constructor, so this property and
    ''' Tables("QuickAssign") are one object.
    ''' </summary>
    Public ReadOnly Property QuickAssign As New DataTable("QuickAssign")

    Public Sub New()
        DataSetName = "MCMainDataSet"
        With QuickAssign.Columns
            ' AssignID is the primary key, so adding a second row with an existing Guid throws a
            ' ConstraintException. The columns are added in the order AssignID, QItem, ItemType,
            ' UserField, and Rows.Add(values) fills them in that order.
            QuickAssign.PrimaryKey = { .Add("AssignID", GetType(Guid))}
            .Add("QItem", GetType(String))
            .Add("ItemType", GetType(Short))
            .Add("UserField", GetType(String))
        End With
        Tables.Add(QuickAssign)
    End Sub
End Class

Namespace MCMainDataSetTableAdapters
    ''' <summary>Loads and saves the QuickAssign table of the database that My.Settings.MCMainConnectionString names.</summary>
    Public Class QuickAssignTableAdapter
        Public Property ClearBeforeFill As Boolean
        ''' <summary>
        ''' The connection string is read once, when the adapter is created. A setting changed later
        ''' affects only adapters created after the change.
        ''' </summary>
        Private ReadOnly Adapter As New SqlDataAdapter("SELECT AssignID, QItem, ItemType, UserField FROM QuickAssign",
                                                       My.Settings.MCMainConnectionString)

        Public Sub New()
            ' UPDATE and DELETE find their row by the Original version of AssignID. If no row
            ' matches, Adapter.Update raises a DBConcurrencyException.
            Adapter.InsertCommand = Command("INSERT INTO QuickAssign (AssignID, QItem, ItemType, UserField) VALUES (@AssignID, @QItem, @ItemType, @UserField)")
            Adapter.UpdateCommand = Command("UPDATE QuickAssign SET QItem = @QItem, ItemType = @ItemType, UserField = @UserField WHERE AssignID = @Original_AssignID")
            Adapter.DeleteCommand = Command("DELETE FROM QuickAssign WHERE AssignID = @Original_AssignID")
        End Sub

        ''' <summary>A command on the adapter's connection with those of these parameters that its text names.</summary>
        Private Function Command(text As String) As SqlCommand
            ' All three commands share the select command's connection. The adapter opens and
            ' closes it for each Fill or Update.
            Dim cmd As New SqlCommand(text, Adapter.SelectCommand.Connection)
            For Each p In {New SqlParameter("@AssignID", SqlDbType.UniqueIdentifier, 16, "AssignID"),
                           New SqlParameter("@QItem", SqlDbType.NVarChar, 30, "QItem"),
                           New SqlParameter("@ItemType", SqlDbType.SmallInt, 2, "ItemType"),
                           New SqlParameter("@UserField", SqlDbType.NVarChar, 25, "UserField"),
                           New SqlParameter("@Original_AssignID", SqlDbType.UniqueIdentifier, 16, "AssignID") With {.SourceVersion = DataRowVersion.Original}}
                ' Each command gets only the parameters whose names its text contains.
                ' "@Original_AssignID" does not contain "@AssignID", so INSERT takes the first
                ' four parameters, UPDATE takes QItem, ItemType, UserField and Original_AssignID,
                ' and DELETE takes Original_AssignID alone. A QItem longer than 30 characters
                ' reaches the database cut to its first 30.
                If text.Contains(p.ParameterName) Then cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function

        Public Function Fill(table As DataTable) As Integer
            ' ClearBeforeFill is False unless set. Without clearing, the primary key makes a
            ' fetched row overwrite the row with the same AssignID instead of adding a duplicate.
            If ClearBeforeFill Then table.Clear()
            Return Adapter.Fill(table)
        End Function

        ''' <summary>Saves the table's added, changed and deleted rows.</summary>
        Public Function Update(table As DataTable) As Integer
            Return Adapter.Update(table)
        End Function
    End Class
End Namespace
