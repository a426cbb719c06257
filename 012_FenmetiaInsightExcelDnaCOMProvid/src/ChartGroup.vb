' Wraps an Excel chart group behind IChartGroup, forwarding HasDropLines to the COM object and
' returning DropLines as a child wrapper.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ChartGroup
    Inherits ExcelObject
    Implements IChartGroup

    Sub New(COMChartGroup As Object, parent As ExcelObject)
        MyBase.New(COMChartGroup, parent)
    End Sub

    Public Property HasDropLines As Boolean Implements IChartGroup.HasDropLines
        Get
            Return COMObject.HasDropLines
        End Get
        Set(value As Boolean)
            COMObject.HasDropLines = value
        End Set
    End Property

    ''' <summary>
    ''' Wrapped with this group as parent; fetched from Excel again on each read.
    ''' </summary>
    Public ReadOnly Property DropLines As IDropLines Implements IChartGroup.DropLines
        Get
            Return GetChildObject(Of DropLines)(COMObject.DropLines)
        End Get
    End Property

End Class
