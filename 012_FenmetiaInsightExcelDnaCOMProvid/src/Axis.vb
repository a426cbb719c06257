' Exposes an Excel chart axis through IAxis by forwarding every property and method to the COM
' axis given to the constructor, keeping no state of its own. Each read or write is a separate
' call into Excel, so values always reflect the chart as it is at that moment. Sub-objects such as
' major gridlines and tick labels are returned wrapped through GetChildObject, with this axis as
' their parent.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Axis
    Inherits ExcelObject
    Implements IAxis

    ''' <summary>
    ''' COMAxis is the Excel axis this wrapper forwards to; parent is the wrapper that produced it,
    ''' passed unchanged to ExcelObject.
    ''' </summary>
    Sub New(COMAxis As Object, parent As ExcelObject)
        MyBase.New(COMAxis, parent)
    End Sub

    Public Property AxisBetweenCategories As Boolean Implements IAxis.AxisBetweenCategories
        Get
            Return COMObject.AxisBetweenCategories
        End Get
        Set(value As Boolean)
            COMObject.AxisBetweenCategories = value
        End Set
    End Property

    ''' <summary>
    ''' Enum values cross the COM boundary as plain numbers, so xlCategoryType has to use the same
    ''' numeric values as Excel's own constants for the conversion to mean the same thing in both
    ''' directions.
    ''' </summary>
    Public Property CategoryType As xlCategoryType Implements IAxis.CategoryType
        Get
            Return COMObject.CategoryType
        End Get
        Set(value As xlCategoryType)
            COMObject.CategoryType = value
        End Set
    End Property

    ''' <summary>
    ''' Removes the axis from the chart in Excel; this wrapper keeps its COM reference after the
    ''' call.
    ''' </summary>
    Public Sub Delete() Implements IAxis.Delete
        COMObject.Delete()
    End Sub

    Public Property HasDisplayUnitLabel As Boolean Implements IAxis.HasDisplayUnitLabel
        Get
            Return COMObject.HasDisplayUnitLabel
        End Get
        Set(value As Boolean)
            COMObject.HasDisplayUnitLabel = value
        End Set
    End Property

    Public Property HasMajorGridlines As Boolean Implements IAxis.HasMajorGridlines
        Get
            Return COMObject.HasMajorGridlines
        End Get
        Set(value As Boolean)
            COMObject.HasMajorGridlines = value
        End Set
    End Property

    Public Property HasMinorGridlines As Boolean Implements IAxis.HasMinorGridlines
        Get
            Return COMObject.HasMinorGridLines
        End Get
        Set(value As Boolean)
            COMObject.HasMinorGridlines = value
        End Set
    End Property

    Public Sub [Select]() Implements IAxis.Select
        COMObject.Select()
    End Sub

    ''' <summary>
    ''' Wrapped with this axis as parent; each read fetches MajorGridlines from Excel again.
    ''' </summary>
    Public ReadOnly Property MajorGridlines As IGridlines Implements IAxis.MajorGridlines
        Get
            Return GetChildObject(Of Gridlines)(COMObject.MajorGridlines)
        End Get
    End Property

    Public Property MajorUnit As Double Implements IAxis.MajorUnit
        Get
            Return COMObject.MajorUnit
        End Get
        Set(value As Double)
            COMObject.MajorUnit = value
        End Set
    End Property

    ''' <summary>
    ''' Excel applies this time unit to MajorUnit only when the category axis is a time-scale axis,
    ''' as set through CategoryType.
    ''' </summary>
    Public Property MajorUnitScale As xlTimeUnit Implements IAxis.MajorUnitScale
        Get
            Return COMObject.MajorUnitScale
        End Get
        Set(value As xlTimeUnit)
            COMObject.MajorUnitScale = value
        End Set
    End Property

    Public ReadOnly Property TickLabels As ITickLabels Implements IAxis.TickLabels
        Get
            Return GetChildObject(Of TickLabels)(COMObject.TickLabels)
        End Get
    End Property

    Public Property TickLabelPosition As xlTickLabelPosition Implements IAxis.TickLabelPosition
        Get
            Return COMObject.TickLabelPosition
        End Get
        Set(value As xlTickLabelPosition)
            COMObject.TickLabelPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Writing this or MinimumScale fixes that end of the axis in Excel instead of leaving it to
    ''' automatic scaling.
    ''' </summary>
    Public Property MaximumScale As Double Implements IAxis.MaximumScale
        Get
            Return COMObject.MaximumScale
        End Get
        Set(value As Double)
            COMObject.MaximumScale = value
        End Set
    End Property

    Public Property MinimumScale As Double Implements IAxis.MinimumScale
        Get
            Return COMObject.MinimumScale
        End Get
        Set(value As Double)
            COMObject.MinimumScale = value
        End Set
    End Property

    Public Property MajorTickMark As xlTickMark Implements IAxis.MajorTickMark
        Get
            Return COMObject.MajorTickMark
        End Get
        Set(value As xlTickMark)
            COMObject.MajorTickMark = value
        End Set
    End Property
End Class
