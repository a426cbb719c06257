' Wraps an Excel chart title. Caption and Text are forwarded straight to the late-bound COM
' object, and Font is returned as a Font wrapper built through GetChildObject.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Public Class ChartTitle : Inherits ExcelObject : Implements IChartTitle

    Public Sub New(COMChartTitle As Object, parent As ExcelObject)
        MyBase.New(COMChartTitle, parent)
    End Sub

    ''' <summary>
    ''' Caption is passed through as an untyped Object, while Text below is converted to and from
    ''' String.
    ''' </summary>
    Public Property Caption As Object Implements Interfaces.Excel.IChartTitle.Caption
        Get
            Return COMObject.Caption
        End Get
        Set(value As Object)
            COMObject.Caption = value
        End Set
    End Property

    Public ReadOnly Property Font As Interfaces.Excel.IFont Implements Interfaces.Excel.IChartTitle.Font
        Get
            Return GetChildObject(Of Font)(COMObject.Font)
        End Get
    End Property

    Public Property Text As String Implements Interfaces.Excel.IChartTitle.Text
        Get
            Return COMObject.Text
        End Get
        Set(value As String)
            COMObject.Text = value
        End Set
    End Property

End Class
