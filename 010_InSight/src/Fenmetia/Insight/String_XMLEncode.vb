' Escapes XML special characters, replacing ampersands first so the entities added afterwards are
' not escaped a second time.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
Public Module String_XMLEncode
    <Extension()>
    Public Function XMLEncodeX(target As String) As String
        Return target.Replace("&", "&amp;").Replace(Microsoft.VisualBasic.ChrW(10), "&#13;").Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;")
    End Function

End Module
End Namespace
