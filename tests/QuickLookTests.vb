''' <summary>
''' Drives frmQuickLook as its caller and its user do, against the SQL Server stand-in that the test
''' command starts, and checks the database afterwards through a fresh QuickAssignTableAdapter.
''' Each test keeps to item types of its own.
''' </summary>
Public Class QuickLookTests
    ''' <summary>
    ''' A fresh table and adapter read the database itself, not any form's loaded rows. The rows
    ''' come back sorted by QItem.
    ''' </summary>
    Private Shared Function Stored(type As Short) As DataRow()
        Dim table = New MCMainDataSet().QuickAssign
        Call New MCMainDataSetTableAdapters.QuickAssignTableAdapter().Fill(table)
        Return table.Select($"ItemType = {type}", "QItem")
    End Function

    ''' <summary>
    ''' Rows added to a fresh table are all in the Added state, so Update sends one INSERT for each,
    ''' each with a new Guid.
    ''' </summary>
    Private Shared Sub Store(type As Short, userField As String, ParamArray items As String())
        Dim table = New MCMainDataSet().QuickAssign
        For Each item In items
            table.Rows.Add(Guid.NewGuid(), item, type, userField)
        Next
        Call New MCMainDataSetTableAdapters.QuickAssignTableAdapter().Update(table)
    End Sub

    ''' <summary>
    ''' Show rather than ShowDialog returns at once, so the test can press the form's buttons while
    ''' it stays open.
    ''' </summary>
    Private Shared Function Open(type As Short, title As String, Optional userFields As Boolean = False) As frmQuickLook
        Dim form As New frmQuickLook
        form.LoadandConnect(type, title, userFields)
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' The list is read through bsQuickAssign, in the order and with the rows that the form itself
    ''' shows.
    ''' </summary>
    Private Shared Function Items(form As frmQuickLook) As String()
        Return form.bsQuickAssign.Cast(Of DataRowView).Select(Function(r) CStr(r("QItem"))).ToArray()
    End Function

    ''' <summary>
    ''' Runs what opens a modal dialog and answers the dialog as a user: types text into its text box
    ''' and clicks the button with the given caption. A dialog without that button is left to another
    ''' Answer. Returns the dialog's caption, or Nothing when no such dialog opened.
    ''' </summary>
    Private Shared Function Answer(open As Action, button As String, Optional text As String = Nothing) As String
        Dim caption As String = Nothing
        ' A WinForms timer ticks only while messages are pumped, here the modal loop that open()
        ' starts. If no dialog opens, open() returns, the timer is disposed and caption stays
        ' Nothing.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                    Dim target = dialog?.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = button)
                    ' Skipping modal forms without the wanted button lets nested Answers share one
                    ' modal loop. Each one waits for its own dialog.
                    If target Is Nothing Then Return
                    timer.Stop()
                    caption = dialog.Text
                    ' Every text box gets the text, even Nothing when no text was given.
                    For Each box In dialog.Controls.OfType(Of TextBox)
                        box.Text = text
                    Next
                    target.PerformClick()
                End Sub
            timer.Start()
            open()
        End Using
        Return caption
    End Function

    <Fact>
    Public Sub OpenListsTheTypesRowsSortedUnderItsTitleAndIcon()
        Store(4016, Nothing, "Kitchen", "Attic")
        Store(25, Nothing, "Bridge")
        Dim form = Open(4016, "Any title")
        ' Rows of type 25 are left out, and the rest come back sorted.
        Assert.Equal({"Attic", "Kitchen"}, Items(form))
        ' For type 4016 the test expects the label's title and icon 12 in place of the title
        ' passed in. For type 7777 it expects the passed title and icon 0.
        Assert.Equal("      Rooms", form.lblQuick.Text)
        Assert.Equal(12, form.lblQuick.ImageIndex)

        form = Open(7777, "My own list")
        Assert.Empty(Items(form))
        Assert.Equal("      My own list", form.lblQuick.Text)
        Assert.Equal(0, form.lblQuick.ImageIndex)

        ' With user fields, the rows whose UserField is the title's first 25 characters.
        Store(31, "O'Brien's rooms on the th", "Mine")
        ' This row has the same type but a different UserField, so the list must leave it out.
        Store(31, "Somebody else", "Theirs")
        Assert.Equal({"Mine"}, Items(Open(31, "O'Brien's rooms on the third floor", True)))
    End Sub

    <Fact>
    Public Sub OpenWithoutTheDatabaseShowsTheDataLoadError()
        Dim settings = brasaLio.My.MySettings.Default
        Dim connection = settings.MCMainConnectionString
        settings("MCMainConnectionString") = "Data Source=127.0.0.1,1;User ID=nobody;Connect Timeout=3"
        Try
            Dim form As New frmQuickLook
            Assert.Equal("Data load error", Answer(Sub() form.LoadandConnect(4016, "Rooms"), "OK"))
        Finally
            settings("MCMainConnectionString") = connection
        End Try
    End Sub

    <Fact>
    Public Sub AcceptReturnsTheChosenRowCloseCancelsAndAnEmptyListStays()
        Store(8020, Nothing, "Blue", "Red")
        Dim form = Open(8020, "Crews")
        ' Next moves from Blue to Red, the second row in QItem order.
        form.DataNavigator1.Buttons.Next.PerformClick()
        Assert.Equal("Red", form.lblItem.Text)
        form.btnAccept.PerformClick()
        Assert.Equal(DialogResult.OK, form.DialogResult)
        Assert.False(form.Visible)
        Assert.Equal("Red", CType(form.bsQuickAssign.Current, DataRowView)("QItem"))

        ' Accept on an empty list must neither set OK nor close the form.
        Dim empty = Open(8021, "Nothing here")
        empty.btnAccept.PerformClick()
        Assert.NotEqual(DialogResult.OK, empty.DialogResult)
        Assert.True(empty.Visible)
        empty.btnClose.PerformClick()
        Assert.Equal(DialogResult.Cancel, empty.DialogResult)
    End Sub

    <Fact>
    Public Sub AddNewStoresTheTrimmedItemWithTheListsTypeAndUserField()
        Store(8024, "Family of Ann", "Aunt")
        Dim form = Open(8024, "Family of Ann", True)
        ' The test expects the leading and trailing spaces trimmed and the text cut to 30
        ' characters. The new row takes the list's type and its UserField from the title.
        Assert.Equal("Add Item", Answer(AddressOf form.btnAddNew.PerformClick, "OK", "  Cousin twice removed on the mother's side "))
        Dim rows = Stored(8024)
        Assert.Equal({"Aunt", "Cousin twice removed on the mo"}, rows.Select(Function(r) r("QItem")))
        Assert.Equal("Family of Ann", rows(1)("UserField"))
        Assert.NotEqual(rows(0)("AssignID"), rows(1)("AssignID"))
        Assert.Equal({"Aunt", "Cousin twice removed on the mo"}, Items(form))

        ' Text of spaces alone must add no row.
        Answer(AddressOf form.btnAddNew.PerformClick, "OK", "   ")
        Assert.Equal(2, Stored(8024).Length)
    End Sub

    <Fact>
    Public Sub RemoveDeletesTheItemOnYesKeepsItOnNoAndShowsADeleteThatFails()
        Store(3035, Nothing, "Box", "Crate")
        Dim form = Open(3035, "Units")
        ' This second form loaded Box before the delete. Its own Remove later finds no such row in
        ' the database and must show the update error.
        Dim other = Open(3035, "Units")
        Assert.Equal("Warning", Answer(AddressOf form.btnRemove.PerformClick, "No"))
        Assert.Equal(2, Stored(3035).Length)
        Answer(AddressOf form.btnRemove.PerformClick, "Yes")
        Assert.Equal({"Crate"}, Stored(3035).Select(Function(r) r("QItem")))

        ' The other list still holds Box, which the database no longer has: its delete fails, and says so.
        Assert.Equal("Update Record Error", Answer(Sub() Answer(AddressOf other.btnRemove.PerformClick, "Yes"), "OK"))
    End Sub

    <Fact>
    Public Sub SaveChangesWritesAnEditedItem()
        Store(3015, Nothing, "Acme")
        Dim form = Open(3015, "Makers")
        ' The edit goes straight into the current row, so Save must end the edit before it sends
        ' the UPDATE.
        CType(form.bsQuickAssign.Current, DataRowView)("QItem") = "Apex"
        form.btnSave.PerformClick()
        Assert.Equal("Apex", Stored(3015).Single()("QItem"))
    End Sub
End Class
