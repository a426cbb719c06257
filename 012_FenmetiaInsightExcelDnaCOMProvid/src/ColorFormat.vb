' Wraps an Office color-format COM object. Reads and writes of Brightness, theme color, RGB and
' tint or shade go directly to the late-bound instance with no range checks here, so any limits on
' these values are those the native object enforces.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Public Class ColorFormat : Inherits ExcelObject : Implements IColorFormat

    Public Sub New(COMColorFormat As Object, parent As ExcelObject)
        MyBase.New(COMColorFormat, parent)
    End Sub

    Public Property Brightness As Single Implements Interfaces.Excel.IColorFormat.Brightness
        Get
            Return COMObject.Brightness
        End Get
        Set(value As Single)
            COMObject.Brightness = value
        End Set
    End Property

    Public Property ObjectThemeColor As Interfaces.Excel.MsoThemeColorIndex Implements Interfaces.Excel.IColorFormat.ObjectThemeColor
        Get
            Return COMObject.ObjectThemeColor
        End Get
        Set(value As Interfaces.Excel.MsoThemeColorIndex)
            COMObject.ObjectThemeColor = value
        End Set
    End Property

    ''' <summary>
    ''' The packed color travels as a VB Long. No conversion or validation happens here beyond what
    ''' late binding applies.
    ''' </summary>
    Public Property RGB As Long Implements Interfaces.Excel.IColorFormat.RGB
        Get
            Return COMObject.RGB
        End Get
        Set(value As Long)
            COMObject.RGB = value
        End Set
    End Property

    Public Property TintAndShade As Single Implements Interfaces.Excel.IColorFormat.TintAndShade
        Get
            Return COMObject.TintAndShade
        End Get
        Set(value As Single)
            COMObject.TintAndShade = value
        End Set
    End Property

End Class
