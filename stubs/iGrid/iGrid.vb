' Stand-in for the third-party iGrid control, which no registry serves: a control holding
' keyed columns and rows of cells, with only the members the program uses. It keeps the values
' it is given and draws them as a plain table.
Public Class iGrid
    Inherits Control

    Public ReadOnly Property Cols As New List(Of String)
    Public ReadOnly Property Rows As New List(Of iGRow)
    Public Property CurrentRow As iGRow

    ' Raised when an edited cell's value is committed.
    Public Event AfterCommitEdit As EventHandler(Of iGAfterCommitEditEventArgs)

    Public ReadOnly Property Cells(rowIndex As Integer, colKey As String) As iGCell
        Get
            Return Rows(rowIndex).Cells(colKey)
        End Get
    End Property

    Public Function AddRow() As iGRow
        Dim row As New iGRow(Me, Rows.Count)
        Rows.Add(row)
        If CurrentRow Is Nothing Then CurrentRow = row
        Invalidate()
        Return row
    End Function

    ' The end of a cell edit: keeps the value and tells the listeners.
    Public Sub CommitEdit(rowIndex As Integer, colKey As String, value As Object)
        Cells(rowIndex, colKey).Value = value
        CurrentRow = Rows(rowIndex)
        RaiseEvent AfterCommitEdit(Me, New iGAfterCommitEditEventArgs(rowIndex, colKey))
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim width As Integer = Math.Max(1, ClientSize.Width \ Math.Max(1, Cols.Count)), height As Integer = Font.Height + 4
        For c As Integer = 0 To Cols.Count - 1
            e.Graphics.DrawRectangle(Pens.Gray, c * width, 0, width, height)
            e.Graphics.DrawString(Cols(c), Font, Brushes.Black, c * width + 2, 2)
            For r As Integer = 0 To Rows.Count - 1
                e.Graphics.DrawRectangle(Pens.LightGray, c * width, (r + 1) * height, width, height)
                e.Graphics.DrawString(Rows(r).Cells(Cols(c)).Text, Font, Brushes.Black, c * width + 2, (r + 1) * height + 2)
            Next
        Next
    End Sub
End Class

Public Class iGRow
    Private ReadOnly _grid As iGrid
    Private ReadOnly _cells As New Dictionary(Of String, iGCell)

    Friend Sub New(grid As iGrid, index As Integer)
        _grid = grid
        Me.Index = index
    End Sub

    Public ReadOnly Property Index As Integer

    ' A cell of this row; the column must be one of the grid's.
    Public ReadOnly Property Cells(colKey As String) As iGCell
        Get
            If Not _grid.Cols.Contains(colKey) Then Throw New ArgumentException("No column with the key '" & colKey & "'.", NameOf(colKey))
            If Not _cells.ContainsKey(colKey) Then _cells(colKey) = New iGCell(_grid)
            Return _cells(colKey)
        End Get
    End Property
End Class

Public Class iGCell
    Private ReadOnly _grid As iGrid
    Private _value As Object

    Friend Sub New(grid As iGrid)
        _grid = grid
    End Sub

    Public Property Value As Object
        Get
            Return _value
        End Get
        Set(value As Object)
            _value = value
            _grid.Invalidate()
        End Set
    End Property

    ' The value as text.
    Public ReadOnly Property Text As String
        Get
            Return Convert.ToString(_value)
        End Get
    End Property
End Class

Public Class iGAfterCommitEditEventArgs
    Inherits EventArgs

    Public Sub New(rowIndex As Integer, colKey As String)
        Me.RowIndex = rowIndex
        Me.ColKey = colKey
    End Sub

    Public ReadOnly Property RowIndex As Integer
    Public ReadOnly Property ColKey As String
End Class
