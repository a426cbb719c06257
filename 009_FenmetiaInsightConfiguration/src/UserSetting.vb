Imports System.Xml.Serialization

Namespace Fenmetia.Insight.Configuration
''' <summary>
''' One setting of the user: a named value in a context ("Automation", "Connection-3"). An
''' encrypted setting keeps its value encrypted in the store.
''' </summary>
Public Class UserSetting

    <XmlAttribute>
    Public Property Context As String

    <XmlAttribute>
    Public Property Name As String

    <XmlAttribute>
    Public Property EncryptionAlgorithm As EncryptionAlgorithm

    <XmlText>
    Public Property Value As String

End Class
End Namespace
