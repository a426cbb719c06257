''' <summary>
''' Counts and indexes the separate areas of a range, each returned as an IRange.
''' </summary>
Public Interface IAreas
    Inherits IExcelObject, IEnumerable(Of IRange)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IRange


End Interface
