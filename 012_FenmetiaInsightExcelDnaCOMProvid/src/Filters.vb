' Presents the host's filters collection as a zero-based list that can be indexed and enumerated.
' IndexEnumerator receives this object through IIndexEnumerable, so enumeration uses the same
' Count and Item shown here.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Filters
    Inherits ExcelObject
    Implements IFilters, IIndexEnumerable(Of IFilter)

    Public Sub New(COMFilters As Object, parent As ExcelObject)
        MyBase.New(COMFilters, parent)
    End Sub

    Public ReadOnly Property Count As Integer Implements IFilters.Count, IIndexEnumerable(Of IFilter).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IFilter Implements IFilters.Item, IIndexEnumerable(Of IFilter).Item
        Get
            ' Callers index from zero while the host collection starts at one, so Item(0) fetches
            ' host item 1 and Item(Count - 1) fetches the last.
            Return GetChildObject(Of Filter)(COMObject.Item(index + 1))
        End Get
    End Property

    Private Function IEnumerator_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IFilter) Implements IEnumerable(Of IFilter).GetEnumerator
        Return New IndexEnumerator(Of IFilter)(Me)
    End Function

End Class
