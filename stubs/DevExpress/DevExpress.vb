' Stand-in for DevExpress's WinForms controls, which no registry serves and which would not run under
' Mono: only the members that frmQuickLook uses, each doing its work on System.Windows.Forms.
Namespace Global.DevExpress.XtraEditors
    Public Class XtraForm
        Inherits Form
    End Class

    Public Enum ImageLocation
        [Default]
        MiddleCenter
    End Enum

    ''' <summary>A button showing ImageList(ImageIndex) before its text, or under it at MiddleCenter.</summary>
    Public Class SimpleButton
        Inherits Button
        Private placed As ImageLocation

        Public Sub New()
            ImageAlign = ContentAlignment.MiddleLeft
            TextImageRelation = TextImageRelation.ImageBeforeText
        End Sub

        Public Property ImageLocation As ImageLocation
            Get
                Return placed
            End Get
            Set(value As ImageLocation)
                placed = value
                If value = ImageLocation.MiddleCenter Then
                    ImageAlign = ContentAlignment.MiddleCenter
                    TextImageRelation = TextImageRelation.Overlay
                End If
            End Set
        End Property
    End Class

    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize

        Public Sub New()
            BorderStyle = BorderStyle.FixedSingle
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class GroupControl
        Inherits GroupBox
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>Moves the current record of the BindingSource in DataSource and shows "position of count".</summary>
    Public Class DataNavigator
        Inherits FlowLayoutPanel
        Public ReadOnly Property Buttons As New NavigatorButtons
        Private WithEvents Source As BindingSource
        Private ReadOnly Position As New Label With {.AutoSize = True, .Margin = New Padding(4, 5, 0, 0)}

        Public Sub New()
            For Each b In {Buttons.First, Buttons.Previous, Buttons.Next, Buttons.Last, Buttons.Append, Buttons.Remove, Buttons.EndEdit, Buttons.CancelEdit}
                b.Size = New Size(24, 22)
                b.Margin = New Padding(0)
                AddHandler b.Click, AddressOf Act
                Controls.Add(b)
            Next
            Controls.Add(Position)
        End Sub

        Public Property DataSource As Object
            Get
                Return Source
            End Get
            Set(value As Object)
                Source = CType(value, BindingSource)
                ShowPosition()
            End Set
        End Property

        Private Sub ShowPosition() Handles Source.PositionChanged, Source.ListChanged
            Position.Text = If(Source Is Nothing, "", $"{Source.Position + 1} of {Source.Count}")
        End Sub

        Private Sub Act(sender As Object, e As EventArgs)
            If sender Is Buttons.First Then Source.MoveFirst()
            If sender Is Buttons.Previous Then Source.MovePrevious()
            If sender Is Buttons.Next Then Source.MoveNext()
            If sender Is Buttons.Last Then Source.MoveLast()
            If sender Is Buttons.Append Then Source.AddNew()
            If sender Is Buttons.Remove Then Source.RemoveCurrent()
            If sender Is Buttons.EndEdit Then Source.EndEdit()
            If sender Is Buttons.CancelEdit Then Source.CancelEdit()
        End Sub
    End Class

    Public Class NavigatorButtons
        Public ReadOnly First As New Button With {.Text = "|<"}
        Public ReadOnly Previous As New Button With {.Text = "<"}
        Public ReadOnly [Next] As New Button With {.Text = ">"}
        Public ReadOnly Last As New Button With {.Text = ">|"}
        Public ReadOnly Append As New Button With {.Text = "+"}
        Public ReadOnly Remove As New Button With {.Text = "-"}
        Public ReadOnly EndEdit As New Button With {.Text = "v"}
        Public ReadOnly CancelEdit As New Button With {.Text = "x"}
    End Class
End Namespace

Namespace Global.DevExpress.XtraGrid
    ''' <summary>
    ''' Shows the DataSource's rows through the main view's visible columns; selecting a row moves the
    ''' data source's current row, and a cell edits its row. The view's auto filter row is a text box
    ''' above the rows that hides the rows not containing its text (the current row stays shown).
    ''' </summary>
    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize
        Private WithEvents Rows As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .MultiSelect = False, .RowHeadersWidth = 24,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Private WithEvents FilterRow As New TextBox With {.Dock = DockStyle.Top, .Visible = False}
        Private Source As Object
        Private WithEvents BoundList As IBindingList
        Private Initializing As Boolean
        Public Property MainView As Views.Base.BaseView
        Public ReadOnly Property ViewCollection As New List(Of Views.Base.BaseView)

        Public Sub New()
            Controls.Add(Rows)
            Controls.Add(FilterRow)
        End Sub

        Public Property DataSource As Object
            Get
                Return Source
            End Get
            Set(value As Object)
                Source = value
                If Not Initializing Then Bind()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            Initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Initializing = False
            Bind()
        End Sub

        Private Sub Bind()
            Rows.DataSource = Nothing
            Rows.Columns.Clear()
            Dim view = TryCast(MainView, Views.Grid.GridView)
            If view IsNot Nothing Then
                For Each c In view.Columns.Where(Function(col) col.Visible).OrderBy(Function(col) col.VisibleIndex)
                    Rows.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Name, .DataPropertyName = c.FieldName,
                                                                         .HeaderText = If(c.Caption, c.FieldName)})
                Next
                ' This stub's auto filter row is one text box above the grid, matched
                ' case-insensitively against the text of every cell in a row. DevExpress's auto
                ' filter row is a row inside the grid, with a filter cell for each column.
                FilterRow.Visible = view.OptionsView.ShowAutoFilterRow
            End If
            Rows.DataSource = Source
            BoundList = TryCast(Source, IBindingList)
            ApplyFilter()
        End Sub

        ''' <summary>
        ''' Keeps the data source's current row on the grid's: a row that AddNew adds becomes current,
        ''' and after a removal, the row that the grid moves to.
        ''' </summary>
        Private Sub FollowList(sender As Object, e As ListChangedEventArgs) Handles BoundList.ListChanged
            If e.ListChangedType = ListChangedType.ItemAdded AndAlso TryCast(BoundList(e.NewIndex), DataRowView)?.IsNew Then
                BindingContext(Source).Position = e.NewIndex
            ElseIf e.ListChangedType = ListChangedType.ItemDeleted AndAlso Rows.CurrentRow IsNot Nothing Then
                BindingContext(Source).Position = Rows.CurrentRow.Index
            End If
        End Sub

        Private Sub ApplyFilter() Handles FilterRow.TextChanged, Rows.DataBindingComplete
            If Rows.DataSource Is Nothing OrElse BindingContext Is Nothing Then Return
            Dim manager = BindingContext(Rows.DataSource, Rows.DataMember)
            Dim all = Rows.Rows.Cast(Of DataGridViewRow)().ToList()
            Dim first = all.FirstOrDefault(AddressOf Matches)
            If first IsNot Nothing AndAlso manager.Position >= 0 AndAlso Not Matches(all(manager.Position)) Then
                manager.Position = first.Index
            End If
            For Each row In all
                ' The current row is never hidden here, even when it fails the filter. If no row
                ' matches, it stays current. In DevExpress a filter hides every row that fails it.
                If row.Index <> manager.Position Then row.Visible = Matches(row)
            Next
        End Sub

        Private Function Matches(row As DataGridViewRow) As Boolean
            Return row.Cells.Cast(Of DataGridViewCell)().Any(
                Function(c) Convert.ToString(c.Value).IndexOf(FilterRow.Text, StringComparison.CurrentCultureIgnoreCase) >= 0)
        End Function
    End Class
End Namespace

Namespace Global.DevExpress.XtraGrid.Views.Base
    Public Class BaseView
        Implements ISupportInitialize
        Public Property Name As String
        Public Property GridControl As GridControl

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace Global.DevExpress.XtraGrid.Views.Grid
    ''' <summary>The columns and options that a GridControl shows its rows by. Grouping is not offered.</summary>
    Public Class GridView
        Inherits Base.BaseView
        Public ReadOnly Property Columns As New List(Of Columns.GridColumn)
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsView As New GridOptionsView
    End Class

    ''' <summary>
    ''' AllowGroup and ShowGroupPanel are kept but never read, so this stub neither groups rows nor
    ''' shows a group panel, whatever they hold. In DevExpress the group panel shows unless
    ''' ShowGroupPanel is False.
    ''' </summary>
    Public Class GridOptionsCustomization
        Public Property AllowGroup As Boolean
    End Class

    Public Class GridOptionsView
        Public Property ShowAutoFilterRow As Boolean
        Public Property ShowGroupPanel As Boolean
    End Class
End Namespace

Namespace Global.DevExpress.XtraGrid.Columns
    ''' <summary>A field of the rows; hidden unless Visible is set.</summary>
    Public Class GridColumn
        Public Property Caption As String
        Public Property FieldName As String
        Public Property Name As String
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer = -1
    End Class
End Namespace
