Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Walks the cells of a range row by row, each as a Range of its own.
''' </summary>
Friend Class RangeEnumerator
    Implements IEnumerator(Of IRange)

    Private ReadOnly _cells As IEnumerator

    Friend Sub New(ByVal range As Range)
        ' Takes the engine range's Cells enumerator, so the order and the set of cells visited are
        ' the engine's.
        _cells = range.SpreadsheetGearRange.Cells.GetEnumerator()
    End Sub

    Public ReadOnly Property Current As IRange Implements IEnumerator(Of IRange).Current
        Get
            ' A new wrapper is built on every read. Two reads of Current for the same cell give
            ' different Range objects, so they must not be compared by reference.
            Return New Range(DirectCast(_cells.Current, SpreadsheetGear.IRange))
        End Get
    End Property

    Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Return _cells.MoveNext()
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        _cells.Reset()
    End Sub

    ''' <summary>
    ''' There is nothing to release, because the field is typed as the non-generic IEnumerator,
    ''' which has no Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
