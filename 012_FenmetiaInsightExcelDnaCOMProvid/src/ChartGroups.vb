' Presents an Excel ChartGroups collection as a zero-based enumerable of IChartGroup wrappers;
' Count and Item forward to the COM collection, and both GetEnumerator overloads return an
' IndexEnumerator over this object.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ChartGroups
    Inherits ExcelObject
    Implements IChartGroups, IIndexEnumerable(Of IChartGroup)

    Sub New(COMChartGroups As Object, parent As ExcelObject)
        MyBase.New(COMChartGroups, parent)
    End Sub

    Public ReadOnly Property Count As Integer Implements IChartGroups.Count, IIndexEnumerable(Of IChartGroup).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IChartGroup Implements IChartGroups.Item, IIndexEnumerable(Of IChartGroup).Item
        Get
            ' Adds 1 to match Excel's 1-based Item, so index 0 returns the first group; no range
            ' check is made here, so out-of-range indexes reach Excel.
            Return GetChildObject(Of ChartGroup)(COMObject.Item(index + 1))
        End Get
    End Property

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New IndexEnumerator(Of IChartGroup)(Me)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IChartGroup) Implements IEnumerable(Of IChartGroup).GetEnumerator
        Return New IndexEnumerator(Of IChartGroup)(Me)
    End Function

End Class
