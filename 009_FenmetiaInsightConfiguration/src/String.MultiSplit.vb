' Splits a string on a substring or on any of a set of characters, passing the search mode on to
' AllIndexesOf.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module String_Split

    <Extension()>
    Public Function Split(target As String, match As String, stringSearchOption As StringSearchOption) As String()

        Dim retVal = New List(Of String)
        Dim lastIndex = 0

        ' For "a--b" split on "--", index 1 yields "a", lastIndex moves to 3, and the trailing add
        ' yields "b".
        For Each index In target.AllIndexesOf(match, 0, stringSearchOption)
            retVal.Add(target.Substring(lastIndex, index - lastIndex))
            lastIndex = index + match.Length
        Next

        ' The remainder is always added, so no match gives the whole string and a trailing
        ' separator gives an empty last piece.
        retVal.Add(target.Substring(lastIndex))

        Return retVal.ToArray()

    End Function

    <Extension()>
    Public Function Split(target As String, seperators As ICollection(Of Char), stringSearchOption As StringSearchOption) As String()

        Dim retVal = New List(Of String)
        Dim lastIndex = 0

        For Each index In target.AllIndexesOf(seperators.ToArray(), 0, stringSearchOption)
            retVal.Add(target.Substring(lastIndex, index - lastIndex))
            lastIndex = index + 1
        Next

        retVal.Add(target.Substring(lastIndex))

        Return retVal.ToArray()

    End Function

End Module
End Namespace
