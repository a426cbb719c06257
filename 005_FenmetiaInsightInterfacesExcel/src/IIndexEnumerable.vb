''' <summary>
''' Generic enumerable with a count and a default integer indexer.
''' </summary>
Public Interface IIndexEnumerable(Of T)
    Inherits IEnumerable(Of T)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As T

End Interface
