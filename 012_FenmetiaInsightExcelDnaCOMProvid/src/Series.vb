' Wraps an Excel chart series COM object behind the ISeries interface, forwarding each property
' and method to the object it was constructed with. Sub-objects such as Border, DataLabels,
' ErrorBars, Format, Points and Interior come back through GetChildObject with their matching
' wrapper type. Scalar properties pass values straight through. The Values and XValues setters
' instead turn an IRange argument into an R1C1 series reference string before assigning it.
Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Series
    Inherits ExcelObject
    Implements ISeries

    ''' <summary>
    ''' The COM series and its parent wrapper are both handed to ExcelObject, and every member below
    ''' reaches Excel through the inherited COMObject.
    ''' </summary>
    Public Sub New(COMSeries As Object, parent As ExcelObject)
        MyBase.New(COMSeries, parent)
    End Sub

    ''' <summary>
    ''' Only ShowValue defaults to True, so a call with no arguments labels each point with its
    ''' value alone. Type and LegendKey are passed by position and the rest by name, so Excel
    ''' matches each flag to its own parameter.
    ''' </summary>
    Public Sub ApplyDataLabels(Optional Type As xlDataLabelsType = xlDataLabelsType.xlDataLabelsShowValue, Optional LegendKey As Object = False, Optional AutoText As Object = False, Optional HasLeaderLines As Object = False, Optional ShowSeriesName As Object = False, Optional ShowCategoryName As Object = False, Optional ShowValue As Object = True, Optional ShowPercentage As Object = False, Optional ShowBubbleSize As Object = False, Optional Separator As Object = Nothing) Implements ISeries.ApplyDataLabels
        COMObject.ApplyDataLabels(Type, LegendKey, AutoText:=AutoText, HasLeaderLines:=HasLeaderLines, ShowSeriesName:=ShowSeriesName, ShowCategoryName:=ShowCategoryName, ShowValue:=ShowValue, ShowPercentage:=ShowPercentage, ShowBubbleSize:=ShowBubbleSize, Separator:=Separator)
    End Sub

    Public Property AxisGroup As xlAxisGroup Implements ISeries.AxisGroup
        Get
            Return COMObject.AxisGroup
        End Get
        Set(value As xlAxisGroup)
            COMObject.AxisGroup = value
        End Set
    End Property

    Public ReadOnly Property Border As IBorder Implements ISeries.Border
        Get
            Return GetChildObject(Of Border)(COMObject.Border)
        End Get
    End Property

    Public Property ChartType As xlChartType Implements ISeries.ChartType
        Get
            Return COMObject.ChartType
        End Get
        Set(value As xlChartType)
            COMObject.ChartType = value
        End Set
    End Property

    Public ReadOnly Property DataLabels As IDataLabels Implements ISeries.DataLabels
        Get
            Return GetChildObject(Of DataLabels)(COMObject.DataLabels)
        End Get
    End Property

    Public Sub Delete() Implements ISeries.Delete
        COMObject.Delete()
    End Sub

    Public Sub ErrorBar(Direction As xlErrorBarDirection, Include As xlErrorBarInclude, Type As xlErrorBarType, Optional Amount As Object = Nothing, Optional MinusValues As Object = Nothing) Implements ISeries.ErrorBar
        ' Only the two optional arguments pass through MissingHelper.Resolve before reaching
        ' Excel; the three enumeration arguments are forwarded unchanged.
        COMObject.ErrorBar(Direction, Include, Type, MissingHelper.Resolve(Amount), MissingHelper.Resolve(MinusValues))
    End Sub

    Public ReadOnly Property ErrorBars As IErrorBars Implements ISeries.ErrorBars
        Get
            Return GetChildObject(Of ErrorBars)(COMObject.ErrorBars)
        End Get
    End Property

    Public ReadOnly Property Format As IChartFormat Implements ISeries.Format
        Get
            Return GetChildObject(Of ChartFormat)(COMObject.Format)
        End Get
    End Property

    Public Property HasErrorBars As Boolean Implements ISeries.HasErrorBars
        Get
            Return COMObject.HasErrorBars
        End Get
        Set(value As Boolean)
            COMObject.HasErrorBars = value
        End Set
    End Property

    Public Property MarkerBackgroundColorIndex As Integer Implements ISeries.MarkerBackgroundColorIndex
        Get
            Return COMObject.MarkerBackgroundColorIndex
        End Get
        Set(value As Integer)
            COMObject.MarkerBackgroundColorIndex = value
        End Set
    End Property

    Public Property MarkerForegroundColorIndex As Integer Implements ISeries.MarkerForegroundColorIndex
        Get
            Return COMObject.MarkerForegroundColorIndex
        End Get
        Set(value As Integer)
            COMObject.MarkerForegroundColorIndex = value
        End Set
    End Property

    Public Property MarkerSize As Integer Implements ISeries.MarkerSize
        Get
            Return COMObject.MarkerSize
        End Get
        Set(value As Integer)
            COMObject.MarkerSize = value
        End Set
    End Property

    Public Property MarkerStyle As xlMarkerStyle Implements ISeries.MarkerStyle
        Get
            Return COMObject.MarkerStyle
        End Get
        Set(value As xlMarkerStyle)
            COMObject.MarkerStyle = value
        End Set
    End Property

    Public Property Name As String Implements ISeries.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property

    Public Property PlotOrder As Integer Implements ISeries.PlotOrder
        Get
            Return COMObject.PlotOrder
        End Get
        Set(value As Integer)
            COMObject.PlotOrder = value
        End Set
    End Property

    Public ReadOnly Property Points As IPoints Implements ISeries.Points
        Get
            Return GetChildObject(Of Points)(COMObject.Points)
        End Get
    End Property

    ''' <summary>
    ''' The getter returns whatever Excel reports, not the IRange that may have been set.
    ''' </summary>
    Public Property Values As Object Implements ISeries.Values
        Get
            Return COMObject.Values
        End Get
        Set(value As Object)
            ' An IRange is not assigned as an object: its absolute A1 address is converted to R1C1
            ' and prefixed with the quoted sheet name. For B2:B5 on Sheet1, Address gives
            ' $B$2:$B$5, ConvertFormula yields R2C2:R5C2, and the series receives
            ' ='Sheet1'!R2C2:R5C2.
            If TypeOf value Is IRange Then
                ' execute this formula to convert range to string
                Dim arAddress = COMObject.Application.ConvertFormula(DirectCast(value, IRange).Address(True, True), xlReferenceStyle.xlA1, xlReferenceStyle.xlR1C1)
                ' The single quotes around the worksheet name keep names that contain spaces valid
                ' in the reference.
                Dim rightFormula As String = "='" & DirectCast(value, IRange).Worksheet.Name & "'!" & arAddress
                COMObject.Values = rightFormula
            Else
                ' Any other value, such as an array or an address string, is assigned to Excel as
                ' given.
                COMObject.Values = value
            End If
        End Set
    End Property


    Public Property XValues As Object Implements ISeries.XValues
        Get
            Return COMObject.XValues
        End Get
        Set(value As Object)
            ' This is the same conversion as the Values setter, applied to the category (X)
            ' values, so both accept an IRange in the same way.
            If TypeOf value Is IRange Then
                ' execute this formula to convert range to string
                Dim arAddress = COMObject.Application.ConvertFormula(DirectCast(value, IRange).Address(True, True), xlReferenceStyle.xlA1, xlReferenceStyle.xlR1C1)
                Dim rightFormula As String = "='" & DirectCast(value, IRange).Worksheet.Name & "'!" & arAddress
                COMObject.XValues = rightFormula
            Else
                COMObject.XValues = value
            End If
        End Set
    End Property

    Public ReadOnly Property Interior As IInterior Implements ISeries.Interior
        Get
            Return GetChildObject(Of Interior)(COMObject.Interior)
        End Get
    End Property
End Class
