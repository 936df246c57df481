' Stand-in for the ComponentOne grid control, built on WinForms' DataGridView: only the members
' that the plug-in calls.
Public Enum TabActionEnum
    ColumnNavigation
End Enum

Public Class ColEventArgs
    Inherits EventArgs
    Public ReadOnly ColIndex As Integer
    Public Sub New(colIndex As Integer)
        Me.ColIndex = colIndex
    End Sub
End Class

Public Class PreviewInfo
    Public Property Location As Point
    Public Property Size As Size
    Public Property ZoomFactor As Double
End Class

Public Class PrintInfo
    Public Property PageSettings As Printing.PageSettings
End Class

Public Class C1TrueDBGrid
    Inherits DataGridView

    Public Event AfterColUpdate(sender As Object, e As ColEventArgs)
    Private updating, rightClick As Boolean

    Public Property AlternatingRows As Boolean
    Public Property FetchRowStyles As Boolean
    Public Property FilterBar As Boolean
    Public Property GroupByCaption As String
    Public ReadOnly Property Images As New List(Of Image)
    Public ReadOnly Property PreviewInfo As New PreviewInfo
    Public ReadOnly Property PrintInfo As New PrintInfo
    Public Property RecordSelectorWidth As Integer
    Public Property TabAction As TabActionEnum
    Public Property PropBag As String

    ' Binding the same table again shows its rows anew, as after a refill; a row that the grid
    ' began for its new-row line while the table was empty is dropped.
    Public Shadows Property DataSource As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(value As Object)
            If MyBase.DataSource IsNot Nothing Then BindingContext(MyBase.DataSource, MyBase.DataMember).CancelCurrentEdit()
            MyBase.DataSource = Nothing
            MyBase.DataSource = value
        End Set
    End Property

    ' A DataTable is bound as it is; DataMember names a table only inside a DataSet.
    Public Shadows Property DataMember As String
        Get
            Return MyBase.DataMember
        End Get
        Set(value As String)
            If Not TypeOf DataSource Is DataTable Then MyBase.DataMember = value
        End Set
    End Property

    Public Shadows ReadOnly Property Columns As New C1DataColumnCollection(Me)

    Public ReadOnly Property Splits As Split()
        Get
            Return {New Split(Me)}
        End Get
    End Property

    ' The index of the current row, or -1.
    Public Property Bookmark As Integer
        Get
            Return If(CurrentCell Is Nothing, -1, CurrentCell.RowIndex)
        End Get
        Set(value As Integer)
            If value < 0 OrElse value >= Rows.Count Then Return
            Dim col = If(CurrentCell IsNot Nothing, CurrentCell.ColumnIndex, MyBase.Columns.GetFirstColumn(DataGridViewElementStates.Visible).Index)
            CurrentCell = Rows(value).Cells(col)
        End Set
    End Property

    ' The row under y, counted from the first row on screen, or -1.
    Public Function RowContaining(y As Integer) As Integer
        Dim row = HitTest(RowHeadersWidth + 1, y).RowIndex
        Return If(row < 0, -1, row - FirstDisplayedScrollingRowIndex)
    End Function

    Public Function RowBookmark(row As Integer) As Integer
        Return If(row < 0, -1, row + FirstDisplayedScrollingRowIndex)
    End Function

    ' A right-click selects the row for the context menu and starts no edit.
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        rightClick = e.Button = MouseButtons.Right
        MyBase.OnMouseDown(e)
        rightClick = False
    End Sub

    Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
        e.Cancel = rightClick
        MyBase.OnCellBeginEdit(e)
    End Sub

    ' Raised once for the user's edit, not for the values that its handlers write.
    Protected Overrides Sub OnCellValueChanged(e As DataGridViewCellEventArgs)
        MyBase.OnCellValueChanged(e)
        If updating OrElse e.RowIndex < 0 OrElse Not IsCurrentCellInEditMode Then Return
        updating = True
        Try
            RaiseEvent AfterColUpdate(Me, New ColEventArgs(e.ColumnIndex))
        Finally
            updating = False
        End Try
    End Sub

    Friend Sub ApplyFilter()
        Dim view = TryCast(DataSource, DataTable)?.DefaultView
        If view Is Nothing Then Return
        Dim parts As New List(Of String)
        For Each col As DataGridViewColumn In MyBase.Columns
            If CStr(col.Tag) <> "" Then
                parts.Add(String.Format("[{0}] = '{1}'", col.DataPropertyName, CStr(col.Tag).Replace("'", "''")))
            End If
        Next
        view.RowFilter = String.Join(" AND ", parts)
    End Sub
End Class

Public Class C1DataColumnCollection
    Private ReadOnly grid As C1TrueDBGrid
    Friend Sub New(grid As C1TrueDBGrid)
        Me.grid = grid
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return grid.ColumnCount
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Object) As C1DataColumn
        Get
            Dim cols = DirectCast(grid, DataGridView).Columns
            Return New C1DataColumn(grid, If(TypeOf index Is String, cols(CStr(index)), cols(CInt(index))))
        End Get
    End Property
End Class

Public Class C1DataColumn
    Private ReadOnly grid As C1TrueDBGrid
    Private ReadOnly col As DataGridViewColumn
    Friend Sub New(grid As C1TrueDBGrid, col As DataGridViewColumn)
        Me.grid = grid
        Me.col = col
    End Sub

    Public ReadOnly Property DataField As String
        Get
            Return col.DataPropertyName
        End Get
    End Property

    ' The cell of this column in the current row.
    Public Property Value As Object
        Get
            Return grid.CurrentRow.Cells(col.Index).Value
        End Get
        Set(value As Object)
            grid.CurrentRow.Cells(col.Index).Value = value
        End Set
    End Property

    ' Shows only the rows whose value in this column equals the text; empty shows all.
    Public Property FilterText As String
        Get
            Return If(col.Tag, "").ToString()
        End Get
        Set(value As String)
            col.Tag = value
            grid.ApplyFilter()
        End Set
    End Property
End Class

Public Class Split
    Private ReadOnly grid As C1TrueDBGrid
    Friend Sub New(grid As C1TrueDBGrid)
        Me.grid = grid
    End Sub

    Public ReadOnly Property DisplayColumns As List(Of C1DisplayColumn)
        Get
            Return (From col As DataGridViewColumn In DirectCast(grid, DataGridView).Columns Select New C1DisplayColumn(col)).ToList()
        End Get
    End Property
End Class

Public Class C1DisplayColumn
    Private ReadOnly col As DataGridViewColumn
    Friend Sub New(col As DataGridViewColumn)
        Me.col = col
    End Sub

    ' A width of 0 hides the column.
    Public Property Width As Integer
        Get
            Return If(col.Visible, col.Width, 0)
        End Get
        Set(value As Integer)
            col.Visible = value > 0
            If value > 0 Then col.Width = value
        End Set
    End Property

    Public Sub AutoSize()
        col.DataGridView.AutoResizeColumn(col.Index, DataGridViewAutoSizeColumnMode.AllCells)
    End Sub
End Class
