' Wraps a glow effect. Color returns the host colour as a read-only ColorFormat wrapper, while
' Radius and Transparency read and write Single values directly on the host. Each access is a
' late-bound call, and the wrapper keeps no local state.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class GlowFormat
    Inherits ExcelObject
    Implements IGlowFormat

    Public Sub New(COMGlowFormat As Object, parent As ExcelObject)
        MyBase.New(COMGlowFormat, parent)
    End Sub

    Public ReadOnly Property Color As IColorFormat Implements IGlowFormat.Color
        Get
            Return GetChildObject(Of ColorFormat)(COMObject.Color)
        End Get
    End Property

    Public Property Radius As Single Implements IGlowFormat.Radius
        Get
            Return COMObject.Radius
        End Get
        Set(value As Single)
            COMObject.Radius = value
        End Set
    End Property

    Public Property Transparency As Single Implements IGlowFormat.Transparency
        Get
            Return COMObject.Transparency
        End Get
        Set(value As Single)
            COMObject.Transparency = value
        End Set
    End Property
End Class
