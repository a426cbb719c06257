' Wraps a host fill format. Transparency, visibility and the solid-fill command pass straight to
' the host, and the foreground colour is exchanged as a ColorFormat wrapper. Reads and writes are
' late bound and happen on every access.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class FillFormat
    Inherits ExcelObject
    Implements IFillFormat

    Public Sub New(COMFillFormat As Object, parent As ExcelObject)
        MyBase.New(COMFillFormat, parent)
    End Sub

    Public Property ForeColor As IColorFormat Implements IFillFormat.ForeColor
        Get
            Return GetChildObject(Of ColorFormat)(COMObject.ForeColor)
        End Get
        Set(value As IColorFormat)
            ' The value must be a wrapper derived from ExcelObject, or the DirectCast fails.
            ' Nothing gets through the cast but throws a NullReferenceException at .COMObject.
            COMObject.ForeColor = DirectCast(value, ExcelObject).COMObject
        End Set
    End Property

    Public Sub Solid() Implements IFillFormat.Solid
        COMObject.Solid()
    End Sub

    Public Property Transparency As Double Implements IFillFormat.Transparency
        Get
            Return COMObject.Transparency
        End Get
        Set(value As Double)
            COMObject.Transparency = value
        End Set
    End Property

    Public Property Visible As msoTriState Implements IFillFormat.Visible
        Get
            Return COMObject.Visible
        End Get
        Set(value As msoTriState)
            COMObject.Visible = value
        End Set
    End Property

End Class
