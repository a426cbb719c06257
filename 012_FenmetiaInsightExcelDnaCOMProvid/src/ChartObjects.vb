' Exposes an Excel chart-object collection both as IChartObjects and as a zero-based
' IIndexEnumerable. Charts are created, counted and fetched through the late-bound COM collection,
' and each result is wrapped as a ChartObject.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ChartObjects : Inherits ExcelObject : Implements IChartObjects, IIndexEnumerable(Of IChartObject)

    Public Sub New(COMChartObjects As Object, parent As ExcelObject)
        MyBase.New(COMChartObjects, parent)
    End Sub

    Public Function Add(left As Object, top As Object, width As Object, height As Object) As Interfaces.Excel.IChartObject Implements IChartObjects.Add
        ' Each coordinate goes through MissingHelper.Resolve before the native Add, and the new
        ' chart object is then wrapped through GetChildObject.
        Return GetChildObject(Of ChartObject)(COMObject.add(MissingHelper.Resolve(left), MissingHelper.Resolve(top), MissingHelper.Resolve(width), MissingHelper.Resolve(height)))
    End Function

    Public ReadOnly Property Count As Integer Implements IChartObjects.Count, IIndexEnumerable(Of IChartObject).Count
        Get
            Return COMObject.Count
        End Get
    End Property


    Default Public ReadOnly Property Item(index As Integer) As IChartObject Implements IIndexEnumerable(Of IChartObject).Item, IChartObjects.Item
        Get
            ' Converts the zero-based index to the collection's one-based numbering, so Item(0)
            ' reads native item 1.
            Return GetChildObject(Of ChartObject)(COMObject.Item(index + 1))
        End Get
    End Property

    Private Function GetEnumeratorBase() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IChartObject) Implements IEnumerable(Of IChartObject).GetEnumerator
        ' Enumeration is delegated to IndexEnumerator, which is handed this collection through its
        ' Count and Item members.
        Return New IndexEnumerator(Of IChartObject)(Me)
    End Function

End Class
