' Splits a string at each match index found with the given search option, collecting the text
' between matches and the remainder after the last one.
Namespace Fenmetia.Insight
Public Module String_Split
    <System.Runtime.CompilerServices.Extension()>
    Public Function [Split](target As String, match As String, stringSearchOption As Configuration.StringSearchOption) As String()
        Dim ret As New List(Of String)
        Dim iCounter As Integer = 0
        For Each value In target.AllIndexesOf(match, 0, stringSearchOption)
            ' An index before iCounter lies inside the previous match and is skipped, so
            ' substrings never overlap and lengths never go negative.
            If value < iCounter Then Continue For
            ret.Add(target.Substring(iCounter, value - iCounter))
            iCounter = value + match.Length
        Next
        ret.Add(target.Substring(iCounter))
        Return ret.ToArray
    End Function
End Module
End Namespace
