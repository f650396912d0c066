''' <summary>
''' The dialog's caller: example TYPE [TITLE [USE-USER-FIELDS]] opens the list of that item type and
''' prints the row that Accept chose.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dialog As New brasaLio.frmQuickLook
        Select Case args.Length
            Case 1 : dialog.LoadandConnect(CShort(args(0)))
            Case 2 : dialog.LoadandConnect(CShort(args(0)), args(1))
            Case Else : dialog.LoadandConnect(CShort(args(0)), args(1), CBool(args(2)))
        End Select
        If dialog.ShowDialog() = DialogResult.OK Then
            Dim row = CType(dialog.bsQuickAssign.Current, DataRowView)
            Console.WriteLine($"QItem={row("QItem")} AssignID={row("AssignID")} ItemType={row("ItemType")} UserField={row("UserField")}")
        End If
    End Sub
End Module
