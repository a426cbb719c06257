' Groups three string-keyed collections, each created empty with the instance: a set of
' in-progress keys and two maps from keys to dictionaries of named ranges.
Option Explicit On
Option Strict On

Namespace Fenmetia.Insight
''' <summary>
''' A precedent cache.
''' </summary>
Public Class PrecedentCache

    Public Property InProgressCache As New HashSet(Of String)
    Public Property AddressCache As New Dictionary(Of String, IDictionary(Of String, Interfaces.Excel.IRange))
    Public Property FormulaCache As New Dictionary(Of String, IDictionary(Of String, Interfaces.Excel.IRange))


End Class
End Namespace
