''' <summary>
''' Wraps an Excel chart's points collection and a single point, passing each read, write and call
''' straight to the late-bound COM object. Points shifts its zero-based index to the one-based COM
''' index. Its enumerators walk the collection through IndexEnumerator, which is built on this
''' object's Count and Item. Each point or data label is returned through GetChildObject with the
''' current wrapper as parent, so callers only see the interfaces. Point forwards position and
''' width, and hands data label options on to the COM ApplyDataLabels call.
''' </summary>
Public Class Points
    Inherits ExcelObject
    Implements Interfaces.Excel.IPoints, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.IPoint)

    Public Sub New(COMPoints As Object, parent As ExcelObject)
        MyBase.New(COMPoints, parent)
    End Sub

#Region " Properties "
    Public ReadOnly Property Count As Integer Implements Interfaces.Excel.IPoints.Count, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.IPoint).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Interfaces.Excel.IPoint Implements Interfaces.Excel.IPoints.Item, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.IPoint).Item
        Get
            ' Callers count from zero and COM counts from one, so index 0 fetches COM item 1 and
            ' index Count - 1 fetches the last item; any other value reaches COM outside 1..Count.
            Return GetChildObject(Of Point)(COMObject.Item(index + 1))
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' The non-generic enumerator hands off to the generic one, so both kinds of loop share the
    ''' same index walk.
    ''' </summary>
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Interfaces.Excel.IPoint) Implements IEnumerable(Of Interfaces.Excel.IPoint).GetEnumerator
        ' The enumerator gets this object as IIndexEnumerable, so its walk depends on Count and
        ' the zero-based Item above.
        Return New Interfaces.Excel.IndexEnumerator(Of Interfaces.Excel.IPoint)(DirectCast(Me, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.IPoint)))
    End Function

#End Region

End Class

Public Class Point
    Inherits ExcelObject
    Implements Interfaces.Excel.IPoint

    Public Sub New(COMPoint As Object, parent As ExcelObject)
        MyBase.New(COMPoint, parent)
    End Sub

#Region " Properties "
    Public ReadOnly Property DataLabel As Interfaces.Excel.IDataLabel Implements Interfaces.Excel.IPoint.DataLabel
        Get
            ' The COM label is returned through GetChildObject, not as the raw COM object, so
            ' callers only see IDataLabel.
            Return GetChildObject(Of DataLabel)(COMObject.DataLabel)
        End Get
    End Property

    ''' <summary>
    ''' Left and Top can be read and written, but Width can only be read; the COM result is
    ''' converted to Double by late binding when it is returned.
    ''' </summary>
    Public Property Left As Double Implements Interfaces.Excel.IPoint.Left
        Get
            Return COMObject.Left
        End Get
        Set
            COMObject.Left = value
        End Set
    End Property

    Public Property Top As Double Implements Interfaces.Excel.IPoint.Top
        Get
            Return COMObject.Top
        End Get
        Set
            COMObject.Top = value
        End Set
    End Property

    Public ReadOnly Property Width As Double Implements Interfaces.Excel.IPoint.Width
        Get
            Return COMObject.Width
        End Get
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' Retrieving Default Parameters from IGlobalApplication.ActiveChart
    ''' </summary>
    ''' <param name="Type">(default=2)</param>
    ''' <param name="LegendKey">(default = false)</param>
    ''' <param name="AutoText">(default=false)</param>
    ''' <param name="HasLeaderLines">(default=false)</param>
    ''' <param name="ShowSeriesName">(default = false)</param>
    ''' <param name="ShowCategoryName">(default=false)</param>
    ''' <param name="ShowValue">(default=true)</param>
    ''' <param name="ShowPercentage">(default=false)</param>
    ''' <param name="ShowBubbleSize">(default=false)</param>
    ''' <param name="Separator">(default=missing)</param>
    Public Sub ApplyDataLabels(Optional ByVal Type As Interfaces.Excel.xlDataLabelsType = Interfaces.Excel.xlDataLabelsType.xlDataLabelsShowValue, Optional ByVal LegendKey As Object = False, Optional ByVal AutoText As Object = False, Optional ByVal HasLeaderLines As Object = False, Optional ByVal ShowSeriesName As Object = False, Optional ByVal ShowCategoryName As Object = False, Optional ByVal ShowValue As Object = True, Optional ByVal ShowPercentage As Object = False, Optional ByVal ShowBubbleSize As Object = False, Optional ByVal Separator As Object = Nothing) Implements Interfaces.Excel.IPoint.ApplyDataLabels
        ' Any failure in the late-bound call is traced and then passed on to the caller.
        Try
            ' Only Separator goes through MissingHelper.Resolve; its default is Nothing, while
            ' every other optional argument has a concrete Boolean or enum default that is passed
            ' as it stands.
            COMObject.ApplyDataLabels(Type, LegendKey, AutoText, HasLeaderLines, ShowSeriesName, ShowCategoryName, ShowValue, ShowPercentage, ShowBubbleSize, MissingHelper.Resolve(Separator))
        Catch ex As Exception
            ' Only a fixed message is traced, and the bare Throw raises the same exception again
            ' with its original stack trace.
            Trace.WriteLine("Error: Point.ApplyingDataLabels", "Error")
            Throw
        End Try
    End Sub

#End Region

End Class
