Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module String_AllIndexesOf

    ''' <summary>
    ''' Locates all indexes of a match string in the target
    ''' </summary>
    ''' <param name="target">The target string to search.</param>
    ''' <param name="match">The string to locate within target.</param>
    ''' <returns>Returns a sorted collection of integers that contains all the indexes of the match string in the target string.</returns>
    <Extension>
    Public Function AllIndexesOf(target As String, match As String) As SortedSet(Of Integer)
        Return target.AllIndexesOf(match, 0)
    End Function

    ''' <summary>
    ''' Locates all indexes of a match string in the target
    ''' </summary>
    ''' <param name="target">The target string to search.</param>
    ''' <param name="match">The string to locate within target.</param>
    ''' <param name="startAt">The zero based index in target to begin the index search for match.</param>
    ''' <returns>Returns a sorted collection of integers that contains all the indexes of the match string in the target string</returns>
    <Extension>
    Public Function AllIndexesOf(target As String, match As String, startAt As Integer) As SortedSet(Of Integer)
        Dim index As Integer
        Dim indexes As New SortedSet(Of Integer)
        index = startAt
        Dim searchAt As Integer = startAt
        ' The search resumes one past each hit, so overlapping matches are all found: "aa" in
        ' "aaa" gives 0 and 1. A negative startAt, or one at or past the end, gives an empty set.
        Do While index >= 0 AndAlso index < target.Length
            index = target.IndexOf(match, searchAt)
            If index >= 0 Then
                indexes.Add(index)
                searchAt = index + 1
            End If
        Loop
        Return indexes
    End Function

    ''' <summary>
    ''' Locates all indexes of a match string in the target
    ''' </summary>
    ''' <param name="target">The target string to search.</param>
    ''' <param name="match">The string to locate within target.</param>
    ''' <param name="startAt">The zero based index in target to begin the index search for match.</param>
    ''' <returns>Returns a sorted collection of integers that contains all the indexes of the match string in the target string</returns>
    <Extension>
    Public Function AllIndexesOf(target As String, match As String, startAt As Integer, stringSearchOption As StringSearchOption) As SortedSet(Of Integer)
        ' Finds every match first, then walks the text from startAt and removes the matches that
        ' start inside quoted text. Quote state begins outside quotes at startAt.
        Dim indexes = target.AllIndexesOf(match, startAt)
        Select Case stringSearchOption
            Case StringSearchOption.IncludeAllText
                Return indexes
            Case Else
                Dim targetChars = target.ToCharArray
                Dim isInQuotes As Boolean = False
                Dim intertextQuoteWasAfterEscape As Boolean = False
                For index As Integer = startAt To targetChars.Length - 1
                    Select Case targetChars(index)
                        Case """"
                            ' IgnoreQuotedText toggles on every quote. IgnoreTextInDoubledQuotes
                            ' toggles only on a quote that directly follows another quote; the
                            ' first quote of the pair just sets the flag, and any other character
                            ' clears it.
                            If stringSearchOption = StringSearchOption.IgnoreQuotedText OrElse (stringSearchOption = StringSearchOption.IgnoreTextInDoubledQuotes AndAlso intertextQuoteWasAfterEscape) Then
                                isInQuotes = Not isInQuotes
                            Else
                                intertextQuoteWasAfterEscape = True
                            End If
                        Case Else
                            intertextQuoteWasAfterEscape = False
                    End Select
                    ' The state is updated before this check, so a match starting on an opening
                    ' quote is dropped and one starting on a closing quote is kept. For example,
                    ' searching "," in a"b,c"d with IgnoreQuotedText removes index 3.
                    If isInQuotes AndAlso indexes.Contains(index) Then
                        indexes.Remove(index)
                    End If
                Next
        End Select
        Return indexes
    End Function

    ''' <summary>
    ''' Locates all indexes of a match string in the target. 
    ''' </summary>
    ''' <param name="target">The target string to search.</param>
    ''' <param name="match">The character to locate within target.</param>
    ''' <param name="startAt">The zero based index in target to begin the index search for match.</param>
    ''' <param name="stringSearchOption">A value from the enumeration that specifies whether to ignore string values in quotes.</param>
    ''' <returns>Returns a sorted collection of integers that contains all the indexes of the match string in the target string</returns>
    <Extension>
    Public Function AllIndexesOf(target As String, match As Char, startAt As Integer, stringSearchOption As StringSearchOption) As SortedSet(Of Integer)
        Return target.AllIndexesOf({match}, startAt, stringSearchOption)
    End Function

    ''' <summary>
    ''' Locates all indexes of a match string in the target. 
    ''' </summary>
    ''' <param name="target">The target string to search.</param>
    ''' <param name="matches">The collection of chars to locate within target.</param>
    ''' <param name="startAt">The zero based index in target to begin the index search for match.</param>
    ''' <param name="stringSearchOption">A value from the enumeration that specifies whether to ignore string values in quotes.</param>
    ''' <returns>Returns a sorted collection of integers that contains all the indexes of the match string in the target string</returns>
    <Extension>
    Public Function AllIndexesOf(target As String, matches() As Char, startAt As Integer, stringSearchOption As StringSearchOption) As SortedSet(Of Integer)
        ' A single char with IncludeAllText goes through the string search. An empty matches array
        ' gives an empty set.
        If stringSearchOption = StringSearchOption.IncludeAllText AndAlso matches.Count = 1 Then
            Return target.AllIndexesOf(matches.Single, startAt)
        Else
            Dim indexes As New SortedSet(Of Integer)
            Dim targetChars = target.ToCharArray
            Dim isInQuotes As Boolean = False
            Dim intertextQuoteWasAfterEscape As Boolean = False
            For index As Integer = startAt To targetChars.Length - 1
                Dim currentChar As Char = targetChars(index)
                If currentChar <> """" Then intertextQuoteWasAfterEscape = False
                If Not stringSearchOption = StringSearchOption.IncludeAllText AndAlso currentChar = """" Then
                    If stringSearchOption = StringSearchOption.IgnoreQuotedText OrElse (stringSearchOption = StringSearchOption.IgnoreTextInDoubledQuotes AndAlso intertextQuoteWasAfterEscape) Then
                        isInQuotes = Not isInQuotes
                    Else
                        intertextQuoteWasAfterEscape = True
                    End If
                End If
                ' Quote state is updated before this test, so with IgnoreQuotedText a quote char
                ' listed in matches is reported only where it closes quoted text.
                If isInQuotes = False AndAlso matches.Contains(currentChar) Then
                    indexes.Add(index)
                End If
            Next
            Return indexes
        End If
    End Function

End Module
End Namespace
