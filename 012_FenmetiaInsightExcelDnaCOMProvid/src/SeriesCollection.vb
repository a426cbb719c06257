''' <summary>
''' Wraps an Excel chart's series collection. Callers can find a series by zero-based position or by
''' name, add a new one, or enumerate them all. Each result is the COM series wrapped through
''' GetChildObject. Enumeration walks the indexes through IndexEnumerator, using Count and the
''' positional Item.
''' </summary>
Public Class SeriesCollection
    Inherits ExcelObject
    Implements Interfaces.Excel.ISeriesCollection, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.ISeries)

    Public Sub New(COMSeriesCollection As Object, parent As ExcelObject)
        MyBase.new(COMSeriesCollection, parent)
    End Sub

#Region " Methods "

    Public Function NewSeries() As Interfaces.Excel.ISeries Implements Interfaces.Excel.ISeriesCollection.NewSeries
        ' The series is added on the COM side, and only its wrapper is returned.
        Return GetChildObject(Of Series)(COMObject.NewSeries)
    End Function

#End Region

#Region " Properties "
    Public ReadOnly Property Count As Integer Implements Interfaces.Excel.ISeriesCollection.Count, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.ISeries).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Interfaces.Excel.ISeries Implements Interfaces.Excel.ISeriesCollection.Item, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.ISeries).Item
        Get
            ' The COM default member is called with index + 1 because COM counts from one, so
            ' position 0 reads COM item 1.
            Return GetChildObject(Of Series)(COMObject(index + 1))
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As Interfaces.Excel.ISeries Implements Interfaces.Excel.ISeriesCollection.Item
        Get
            ' The name goes to the COM default member unchanged, without the zero-based shift used
            ' for positions.
            Return GetChildObject(Of Series)(COMObject(name))
        End Get
    End Property

#End Region

#Region " Enumerator "

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Interfaces.Excel.ISeries) Implements IEnumerable(Of Interfaces.Excel.ISeries).GetEnumerator
        ' The enumerator uses the positional Item, never the name lookup.
        Return New Interfaces.Excel.IndexEnumerator(Of Interfaces.Excel.ISeries)(DirectCast(Me, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.ISeries)))
    End Function

#End Region

End Class
