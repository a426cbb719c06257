''' <summary>
''' Exposes the tick labels of a chart axis. Font and format come back as wrapped child objects,
''' while name, number format and orientation read or write straight through to COM.
''' </summary>
Public Class TickLabels
    Inherits ExcelObject
    Implements Interfaces.Excel.ITickLabels

    Public Sub New(COMTickLabels As Object, parent As ExcelObject)
        MyBase.New(COMTickLabels, parent)
    End Sub

    Public ReadOnly Property Font As Interfaces.Excel.IFont Implements Interfaces.Excel.ITickLabels.Font
        Get
            Return Me.GetChildObject(Of Font)(COMObject.Font)
        End Get
    End Property

    Public ReadOnly Property Format As Interfaces.Excel.IChartFormat Implements Interfaces.Excel.ITickLabels.Format
        Get
            Return Me.GetChildObject(Of ChartFormat)(COMObject.Format)
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Interfaces.Excel.ITickLabels.Name
        Get
            Return COMObject.Name
        End Get
    End Property

    Public Property NumberFormat As String Implements Interfaces.Excel.ITickLabels.NumberFormat
        Get
            Return COMObject.NumberFormat
        End Get
        Set(value As String)
            ' The string is an Excel number format code, so "0.0%" shows 0.25 as 25.0%. It is
            ' handed to COM without any check.
            COMObject.NumberFormat = value
        End Set
    End Property

    Public Property Orientation As Interfaces.Excel.xlTickLabelOrientation Implements Interfaces.Excel.ITickLabels.Orientation
        Get
            Return COMObject.Orientation
        End Get
        Set(value As Interfaces.Excel.xlTickLabelOrientation)
            ' Orientation crosses to COM as the enum's underlying number.
            COMObject.Orientation = value
        End Set
    End Property

End Class
