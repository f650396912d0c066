Imports System.Data.SqlClient
Public Class frmQuickLook
    ''' <summary>
    ''' Set to True before AddNew in AddNewItem and again by the binding source's AddingNew handler,
    ''' so it marks that a row is being added.
    ''' </summary>
    Private AddingRecord As Boolean = False
    ''' <summary>
    ''' Cleared by SaveChanges after the table adapter has written every pending change.
    ''' </summary>
    Private HasChanges As Boolean = False
    ''' <summary>
    ''' Item type code passed to LoadandConnect; it selects which rows the filter shows and is
    ''' stamped on each new row.
    ''' </summary>
    Private QkType As Short
    Private MainConnect As String
    ''' <summary>
    ''' Holds the first 25 characters of the caller's title, taken before the title is replaced by
    ''' the Select Case below.
    ''' </summary>
    Private strUserField As String
    Private UseUserFields As Boolean = False
    ''' <summary>
    ''' LoadandConnect fills the same table, so whichever of the two runs later sets the rows the
    ''' grid shows.
    ''' </summary>
    Private Sub frmQuickLook_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.taQuickAssign.Fill(Me.MCMainDataSet.QuickAssign)
    End Sub
    ''' <summary>
    ''' Prepares the form before it is shown: reads the connection string, loads the rows, sets sort
    ''' and filter, and picks the header text and image from the type code.
    ''' </summary>
    Public Sub LoadandConnect(ByVal dQuickType As Short, Optional ByVal dTitle As String = "Quick Selection",
                              Optional ByVal oUseUserFields As Boolean = False, Optional ByVal dReadOnly As Boolean = False)
        Dim LargeImageIndex As Short
        ' Reads MC/Temp/Connect from the application's saved settings and falls back to the
        ' project's connection string; DelItem connects with this value and the error message
        ' shows it.
        MainConnect = GetSetting("MC", "Temp", "Connect", My.Settings.MCMainConnectionString)
        Try
            Me.taQuickAssign.Fill(Me.MCMainDataSet.QuickAssign)
        Catch ex As Exception
            Dim msg As String = ex.Message & vbCrLf & vbCrLf & "Sub: LoadandConnect" & vbCrLf & vbCrLf & MainConnect
            MessageBox.Show(msg, "Data load error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The filter and sort below are still set, so a later load shows only this type's rows.
        End Try
        bsQuickAssign.Sort = "QItem"
        QkType = dQuickType
        UseUserFields = oUseUserFields
        ' Mid keeps at most 25 characters, e.g. a 30-character title gives its first 25, matching
        ' the truncation used when a new row's UserField is set.
        strUserField = Mid(dTitle, 1, 25)
        If Not UseUserFields Then
            ' For type 3010 this gives the filter ItemType = '3010'; the number is compared as
            ' text.
            bsQuickAssign.Filter = "ItemType = '" & QkType.ToString & "'"
        Else
            ' Apostrophes are doubled so a title such as O'Neil becomes 'O''Neil' and stays inside
            ' the quoted filter value.
            bsQuickAssign.Filter = "ItemType = '" & QkType.ToString & "' AND UserField = '" & Replace(strUserField, "'", "''") & "'"
        End If

        ' A code that matches no case keeps image 0 and the caller's own title.
        LargeImageIndex = 0
        ' Several codes share a title but not an image: 3015 and 4010 are both Manufacturers, with
        ' images 7 and 18.
        Select Case QkType
            Case Is = 20, 3010, 6610, 9004 'Class
                dTitle = "Classifications"
                LargeImageIndex = 3
            Case Is = 10 'Location
                dTitle = "Locations"
                LargeImageIndex = 2
            Case Is = 3020, 9002
                dTitle = "Locations"
                LargeImageIndex = 8
            Case Is = 25, 4064 'Project
                dTitle = "Projects"
                LargeImageIndex = 4
            Case Is = 3025, 9006
                dTitle = "Storage Location"
                LargeImageIndex = 9
            Case Is = 3030, 4008 'Account List
                dTitle = "Accounts"
                LargeImageIndex = 6
            Case Is = 3035
                dTitle = "Unit Types"
                LargeImageIndex = 13
            Case Is = 3015
                dTitle = "Manufacturers"
                LargeImageIndex = 7
            Case Is = 4010
                dTitle = "Manufacturers"
                LargeImageIndex = 18
            Case Is = 4062
                dTitle = "Trip Designation"
                LargeImageIndex = 2
            Case Is = 4014
                dTitle = "Building"
                LargeImageIndex = 19
            Case Is = 4016, 6630
                dTitle = "Rooms"
                LargeImageIndex = 12
            Case Is = 4034
                dTitle = "Lease Companies"
                LargeImageIndex = 20
            Case Is = 4060
                dTitle = "Trip Purpose"
                LargeImageIndex = 21
            Case Is = 8010
                dTitle = "Job Titles"
                LargeImageIndex = 22
            Case Is = 8020
                dTitle = "Crews"
                LargeImageIndex = 24
            Case Is = 8024
                dTitle = "Relationship"
                LargeImageIndex = 23
            Case Is = 6025
                dTitle = "Classifications"
                LargeImageIndex = 3
        End Select
        lblQuick.Text = "      " & dTitle
        lblQuick.ImageIndex = LargeImageIndex
    End Sub
    ''' <summary>
    ''' Asks for a name, adds the row, writes it to the database at once and reloads the table, so
    ''' no separate Save is needed for additions.
    ''' </summary>
    Private Sub AddNewItem()
        Dim NewString As String = InputBox("Enter new item in the space provided and click OK.", "Add Item", "new")
        ' Cancel returns an empty string, so it ends here just like blank or all-space input, and
        ' no row is added.
        If Trim(NewString) = "" Then
            Exit Sub
        End If
        NewString = Trim(NewString)
        Dim drv As DataRowView
        AddingRecord = True
        bsQuickAssign.AddNew()
        Try
            drv = CType(bsQuickAssign.Current, DataRowView)
            ' The key is made here as a new Guid, so the row has its AssignID before it is sent to
            ' the database.
            drv("AssignID") = System.Guid.NewGuid()
            ' Only the first 30 characters of the trimmed entry are stored.
            drv("QItem") = Mid(NewString, 1, 30)
            drv("ItemType") = QkType
            If UseUserFields Then
                drv("UserField") = Mid(strUserField, 1, 25)
            End If
            bsQuickAssign.EndEdit()
            Me.taQuickAssign.Update(Me.MCMainDataSet.QuickAssign)
            ' The grid is unbound while Fill reloads the table and bound again once the new rows
            ' are in place.
            gridQuickAssign.DataSource = Nothing
            Me.taQuickAssign.Fill(Me.MCMainDataSet.QuickAssign)
            gridQuickAssign.DataSource = bsQuickAssign

        Catch ex As Exception
            ' The row that could not be stored leaves the table, and the grid is bound again.
            drv.Row.RejectChanges()
            gridQuickAssign.DataSource = bsQuickAssign
            MessageBox.Show(ex.Message, "Add Item Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub bsQuickAssign_AddingNew(ByVal sender As Object, ByVal e As System.ComponentModel.AddingNewEventArgs) Handles bsQuickAssign.AddingNew
        AddingRecord = True
    End Sub
    ''' <summary>
    ''' Shows the current row's QItem in lblItem, using an empty text for a null value; when the
    ''' list is empty the label keeps its last text.
    ''' </summary>
    Private Sub bsQuickAssign_CurrentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bsQuickAssign.CurrentChanged
        If bsQuickAssign.Count > 0 Then
            Dim drv As DataRowView = CType(bsQuickAssign.Current, DataRowView)
            If Not IsDBNull(drv("QItem")) Then
                lblItem.Text = CType(drv("QItem"), String)
            Else
                lblItem.Text = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does nothing without a current row; otherwise asks for confirmation and only a Yes removes
    ''' and saves.
    ''' </summary>
    Private Sub DeleteRecord()
        If bsQuickAssign.Current Is Nothing Then Exit Sub
        Dim drv As DataRowView = CType(bsQuickAssign.Current, DataRowView)
        Dim OverWrite As DialogResult
        Dim ItemString As String
        ItemString = CType(drv("QItem"), String)
        Dim Msg As String = "Do you really want to delete the selected item?" & vbCrLf & vbCrLf & ItemString
        Try
            OverWrite = MessageBox.Show(Msg, "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If OverWrite = Windows.Forms.DialogResult.No Then Exit Sub
            ' RemoveCurrent marks the row deleted in the local table, and SaveChanges then sends
            ' that deletion through the table adapter.
            bsQuickAssign.RemoveCurrent()
            SaveChanges()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Delete Record Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the Assignments row with the given ID by a parameterised DELETE on its own
    ''' connection; it returns True only when the command and the later adapter update both succeed.
    ''' </summary>
    Private Function DelItem(ByVal ItemID As String, ByVal quickType As Short) As Boolean
        Dim myItemAdapter As SqlDataAdapter
        Dim myItemDT As DataTable
        Dim myItemCommand As SqlCommand
        Dim myItemconnection As SqlConnection
        Dim delCmd As String
        Dim selCmd As String = ""
        Dim ItemRow As DataRow
        Dim BaseConnection As String
        DelItem = False
        Me.Cursor = Cursors.WaitCursor
        BaseConnection = MainConnect

        selCmd = "SELECT AssignID FROM Assignments WHERE AssignID = @ItemID_sel"
        delCmd = "DELETE Assignments WHERE AssignID = @ItemID_del"
        myItemAdapter = New SqlDataAdapter(selCmd, BaseConnection)
        myItemAdapter.SelectCommand.Parameters.AddWithValue("@ItemID_sel", ItemID)

        myItemDT = New DataTable("Assignments")
        ' The adapter opens and closes its own connection for this Fill, separate from
        ' myItemconnection.
        myItemAdapter.Fill(myItemDT)
        myItemconnection = New SqlConnection(BaseConnection)
        myItemconnection.Open()
        myItemCommand = New SqlCommand(delCmd, myItemconnection)
        myItemCommand.Parameters.AddWithValue("ItemID_del", ItemID)

        ItemRow = myItemDT.Rows(0)
        Try
            ' On failure the message is shown, the connection closed and the cursor restored, and
            ' the function ends still returning False.
            myItemCommand.ExecuteNonQuery()
            ItemRow.AcceptChanges()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Delete Item Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            myItemconnection.Close()
            Me.Cursor = Cursors.Default
            Exit Function
        End Try
        Try
            myItemAdapter.Update(myItemDT)
            DelItem = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Delete Item Error 2", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            myItemconnection.Close()
            Me.Cursor = Cursors.Default
        End Try

    End Function
    Private Sub btnAddNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        AddNewItem()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        DeleteRecord()
    End Sub
    ''' <summary>
    ''' Ends any edit in progress and writes every added, changed and deleted QuickAssign row; on
    ''' failure HasChanges keeps its value and the error is shown.
    ''' </summary>
    Private Sub SaveChanges()
        Try
            bsQuickAssign.EndEdit()
            Me.taQuickAssign.Update(Me.MCMainDataSet.QuickAssign)
            HasChanges = False
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Update Record Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Hides with OK instead of closing, so the form object and its current row stay in memory;
    ''' with no rows in the filtered list it only beeps.
    ''' </summary>
    Private Sub btnAccept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAccept.Click
        If bsQuickAssign.Count > 0 Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Hide()
        Else
            Beep()
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveChanges()
    End Sub

End Class
