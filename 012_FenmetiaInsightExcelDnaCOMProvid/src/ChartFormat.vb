' Wraps a chart element's format COM object behind IChartFormat; Fill and Line each fetch their
' sub-object from Excel on every read and return it wrapped by GetChildObject with this format as
' parent.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ChartFormat
    Inherits ExcelObject
    Implements IChartFormat

    Sub New(COMChartFormat As Object, parent As ExcelObject)
        MyBase.New(COMChartFormat, parent)
    End Sub

    Public ReadOnly Property Fill As IFillFormat Implements IChartFormat.Fill
        Get
            Return GetChildObject(Of FillFormat)(COMObject.Fill)
        End Get
    End Property

    Public ReadOnly Property Line As ILineFormat Implements IChartFormat.Line
        Get
            Return GetChildObject(Of LineFormat)(COMObject.Line)
        End Get
    End Property

End Class
