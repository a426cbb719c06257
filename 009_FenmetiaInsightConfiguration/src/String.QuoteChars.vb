' Wraps text in a quote character; with a double quote, DoubleDoubleQuotes runs on the text before
' wrapping.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module String_ApplyQuotes

    <Extension()>
    Public Function ApplyQuotes(target As String, quoteChar As Char) As String
        If quoteChar = """"c Then target = target.DoubleDoubleQuotes()
        target = quoteChar & target & quoteChar
        Return target
    End Function

End Module
End Namespace
