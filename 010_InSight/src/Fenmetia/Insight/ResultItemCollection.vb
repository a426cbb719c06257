' Collects values together with their row and column positions and turns them into arrays. Add
' tracks the highest row and column index seen, and To2DArray sizes its array from those counts.
' Items must therefore go through this class's Add, because a call through a List(Of ResultItem)
' reference reaches the base Add and skips the count update.
Namespace Fenmetia.Insight
    <Serializable()>
    Public Class ResultItem
        Public RowIndex As Integer
        Public ColumnIndex As Integer
        Public ColumnName As String
        Public Value As Object

        Public Sub New(rowIndex As Integer, columnIndex As Integer, columnName As String, value As Object)
            Me.RowIndex = rowIndex
            Me.ColumnIndex = columnIndex
            Me.ColumnName = columnName
            Me.Value = value
        End Sub

    End Class

    <Serializable()>
    Public Class ResultItemCollection
        Inherits List(Of ResultItem)

        Private _rowCount As Integer
        Private _colCount As Integer

        Public ReadOnly Property RowCount As Integer
            Get
                Return _rowCount
            End Get
        End Property

        Public ReadOnly Property ColCount As Integer
            Get
                Return _colCount
            End Get
        End Property

        Public Function ToArray() As Object()
            ' Returns column-0 items in the order they were added. For a two-column result this
            ' gives the first column only.
            Return (From item In Me
                    Where item.ColumnIndex = 0 'assume the object is 1 dimensional if column is 0
                    Select item.Value).ToArray
        End Function

        Public Function To2DArray() As Object(,)
            ' An empty collection gives bounds of -1, and so a 0-by-0 array. Positions with no
            ' item stay Nothing.
            Dim arr(RowCount - 1, ColCount - 1) As Object
            For Each item As ResultItem In Me
                arr(item.RowIndex, item.ColumnIndex) = item.Value
            Next
            Return arr
        End Function

        Public Overridable Shadows Sub Add(item As ResultItem)
            MyBase.Add(item)
            ' Counts only grow. For example, items at (0,0) and then (2,1) give RowCount 3 and
            ' ColCount 2.
            If item.RowIndex + 1 > RowCount Then _rowCount = item.RowIndex + 1
            If item.ColumnIndex + 1 > ColCount Then _colCount = item.ColumnIndex + 1
        End Sub

        Public Overridable Shadows Sub AddRange(collection As IEnumerable(Of ResultItem))
            Throw New NotSupportedException
        End Sub
    End Class
End Namespace
