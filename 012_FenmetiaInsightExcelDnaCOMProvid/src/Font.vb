' Wraps a host font and forwards each style property with a late-bound read or write. Values are
' converted between host types and the interface types on the way. Underline is the one property
' that is translated rather than passed through.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Font
    Inherits ExcelObject
    Implements IFont

    Public Property Bold As Boolean Implements IFont.Bold
        Get
            Return COMObject.Bold
        End Get
        Set(value As Boolean)
            COMObject.Bold = value
        End Set
    End Property

    Public Property Color As Integer Implements IFont.Color
        Get
            Return COMObject.Color
        End Get
        Set(value As Integer)
            COMObject.Color = value
        End Set
    End Property

    Public Property ColorIndex As Integer Implements IFont.ColorIndex
        Get
            Return COMObject.ColorIndex
        End Get
        Set(value As Integer)
            COMObject.ColorIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The host's underline style is read as True for any style other than the host's 'none' style.
    ''' </summary>
    Public Property Underline As Boolean Implements IFont.Underline
        Get
            ' For example, a host value of -4142 reads False and any other style number reads
            ' True; a host value that CInt cannot convert throws.
            Return CInt(COMObject.Underline) <> xlUnderlineStyleNone
        End Get
        Set(value As Boolean)
            ' The setter gives the Boolean itself to the host rather than a style constant, so
            ' reading back may not round-trip to the same host style.
            COMObject.Underline = value
        End Set
    End Property

    Public Property Italic As Boolean Implements IFont.Italic
        Get
            Return COMObject.Italic
        End Get
        Set(value As Boolean)
            COMObject.Italic = value
        End Set
    End Property

    Public Property Name As String Implements IFont.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property

    Public Property Size As Integer Implements IFont.Size
        Get
            ' The host value is converted to Integer with Visual Basic's round-to-even rule, so
            ' 10.5 reads as 10 and 11.5 as 12.
            Return COMObject.Size
        End Get
        Set(value As Integer)
            COMObject.Size = value
        End Set
    End Property

    Private Const xlUnderlineStyleNone As Integer = -4142

    Public Sub New(COMFontObject As Object, parent As ExcelObject)
        MyBase.New(COMFontObject, parent)
    End Sub
End Class
