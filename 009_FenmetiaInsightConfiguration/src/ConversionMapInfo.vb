' XML form of a conversion mapping, with each value carried as an attribute of its element and
' read back through IConversionMap.
Imports Insight.Interfaces.Excel
Imports System.Xml.Serialization

Namespace Fenmetia.Insight.Configuration
Public Class ConversionMapInfo : Inherits NamedConfigurationNode : Implements IConversionMap

    ''' <summary>
    ''' Enabled starts true, so a mapping without an Enabled attribute stays enabled after
    ''' deserialization.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me.Enabled = True
    End Sub

    <XmlAttribute("Enabled")>
    Public Property Enabled As Boolean Implements IConversionMap.Enabled

    <XmlAttribute("From")>
    Public Property From As String Implements IConversionMap.From
    <XmlAttribute("To")>
    Public Property [To] As String Implements IConversionMap.To

    <XmlAttribute("Type")>
    Public Property [Type] As ConversionMapType Implements IConversionMap.Type

End Class
End Namespace
