''' <summary>
''' Enumerates a collection through its Count and its zero-based Item, from 0 to Count - 1.
''' Count is read again on each step.
''' </summary>
Public Class IndexEnumerator(Of T)
    Implements IEnumerator(Of T)

    Private ReadOnly _items As IIndexEnumerable(Of T)
    Private _index As Integer = -1

    Public Sub New(items As IIndexEnumerable(Of T))
        _items = items
    End Sub

    Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
        Get
            Return _items.Item(_index)
        End Get
    End Property

    Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        If _index < _items.Count Then _index += 1
        Return _index < _items.Count
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        _index = -1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
