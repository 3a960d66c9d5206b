' Replacement of the maker's TORTERIO library: the DataVisualizer grid control, written from its callers in RenveLio.
Namespace TORTERIO

    ''' <summary>
    ''' Shows a DataTable in MainGrid, one grid column per table column, named after it. When not
    ''' read-only, only the columns in EditableColumnNames can be edited.
    ''' </summary>
    Public Class DataVisualizer
        Inherits UserControl

        Public ReadOnly Property MainGrid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
        Public ReadOnly Property EditableColumnNames As New List(Of String)
        Public Property DefaultCategoryName As String
        Public Property NewColumnVisibility As Boolean
        Public Property ShowEmptyColumns As Boolean
        Public Event CellFormat As DataGridViewCellFormattingEventHandler
        Private pIsReadOnly As Boolean

        Public Sub New()
            Controls.Add(MainGrid)
            AddHandler MainGrid.CellFormatting, Sub(sender, e) RaiseEvent CellFormat(sender, e)
            AddHandler MainGrid.DataBindingComplete, Sub(sender, e) SetEditable()
        End Sub

        Public Property DataSource As Object
            Get
                Return MainGrid.DataSource
            End Get
            Set(value As Object)
                MainGrid.DataSource = value
            End Set
        End Property

        Public Property IsReadOnly As Boolean
            Get
                Return pIsReadOnly
            End Get
            Set(value As Boolean)
                pIsReadOnly = value
                SetEditable()
            End Set
        End Property

        Private Sub SetEditable()
            For Each col As DataGridViewColumn In MainGrid.Columns
                col.ReadOnly = pIsReadOnly OrElse Not EditableColumnNames.Contains(col.Name)
            Next
        End Sub

    End Class

End Namespace
