' Wraps an Excel chart plot area, passing Top straight through to COM and returning Border and
' Interior as wrapped child objects.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class PlotArea
    Inherits ExcelObject
    Implements IPlotArea

    Public Sub New(COMPlotArea As Object, parent As ExcelObject)
        MyBase.New(COMPlotArea, parent)
    End Sub

    Public ReadOnly Property Border As IBorder Implements IPlotArea.Border
        Get
            Return GetChildObject(Of Border)(COMObject.Border)
        End Get
    End Property
    Public ReadOnly Property Interior As IInterior Implements IPlotArea.Interior
        Get
            Return GetChildObject(Of Interior)(COMObject.Interior)
        End Get
    End Property
    ''' <summary>
    ''' Top is read and written as a Double and forwarded without any range check.
    ''' </summary>
    Public Property Top As Double Implements IPlotArea.Top
        Get
            Return COMObject.Top
        End Get
        Set(value As Double)
            COMObject.Top = value
        End Set
    End Property
End Class
