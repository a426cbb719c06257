' XML-serializable holder whose Text property takes an element's inner text.
Imports System.Xml.Serialization

Namespace Fenmetia.Insight.Configuration
Public Class ClientFilterInfo

    <XmlText()>
    Public Property Text As String

End Class
End Namespace
