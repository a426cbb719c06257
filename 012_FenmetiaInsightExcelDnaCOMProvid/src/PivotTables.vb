' Wraps an Excel PivotTables collection, exposing it by zero-based position, by name, and as an
' enumeration of IPivotTable wrappers.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class PivotTables
    Inherits ExcelObject
    Implements IPivotTables, IIndexEnumerable(Of IPivotTable)

    Public Sub New(COMPivotTables As Object, parent As ExcelObject)
        MyBase.New(COMPivotTables, parent)
    End Sub

    Public ReadOnly Property Count As Integer Implements IPivotTables.Count, IIndexEnumerable(Of IPivotTable).Count
        Get
            Return COMObject.Count
        End Get
    End Property
    Public ReadOnly Property Item(index As Integer) As IPivotTable Implements IPivotTables.Item, IIndexEnumerable(Of IPivotTable).Item
        Get
            ' Callers index from zero while the COM collection is one-based. Index 0 fetches COM
            ' item 1, and index Count - 1 fetches the last table.
            Return GetChildObject(Of PivotTable)(COMObject(index + 1))
        End Get
    End Property
    Public ReadOnly Property Item(name As String) As IPivotTable Implements IPivotTables.Item
        Get
            Return GetChildObject(Of PivotTable)(COMObject(name))
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' IndexEnumerator receives this collection through IIndexEnumerable, whose Count and
    ''' zero-based Item are the ones implemented here. The non-generic GetEnumerator above returns
    ''' this same enumerator.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of IPivotTable) Implements IEnumerable(Of IPivotTable).GetEnumerator
        Return New IndexEnumerator(Of IPivotTable)(Me)
    End Function
End Class
