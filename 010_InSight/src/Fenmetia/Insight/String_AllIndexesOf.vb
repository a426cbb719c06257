Namespace Fenmetia.Insight
''' <summary>
''' Returns a sorted list of all indexes of the  in .
''' </summary>
''' <param name="target">The string to search.</param>
''' <param name="match">The string to match.</param>
''' <returns>A sorted list of all starting indexes that the string  was matched at.</returns>
''' <remarks></remarks>
Public Module String_AllIndexesOf
    <System.Runtime.CompilerServices.Extension()>
    Public Function AllIndexesOf(target As String, match As String) As SortedSet(Of Integer)
        ' Searches from index 0.
        Return AllIndexesOf(target, match, 0)
    End Function
  
    ''' <summary>
    ''' Returns a sorted list of all indexes of the  in .
    ''' </summary>
    ''' <param name="target">The string to search.</param>
    ''' <param name="match">The string to match.</param>
    ''' <returns>A sorted list of all starting indexes that the string  was matched at.</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AllIndexesOf(target As String, match As String, startAt As Integer) As SortedSet(Of Integer)
        ' A negative startAt, or one at or past the end of target, skips the loop and returns an
        ' empty set.
        Dim ret As New SortedSet(Of Integer)
        Dim iLastIndex As Integer = startAt
        Dim iSearchFrom As Integer = startAt
        While (iLastIndex >= 0) AndAlso (iLastIndex < target.Length)
            ' IndexOf(String, Integer) compares using the current culture.
            iLastIndex = target.IndexOf(match, iSearchFrom)
            If iLastIndex >= 0 Then
                ret.Add(iLastIndex)
                ' Searching resumes one character after the last match start, so overlapping
                ' matches are found, e.g. "aa" in "aaa" gives {0, 1}.
                iSearchFrom = iLastIndex + 1
            End If
        End While
        Return ret
    End Function

    ''' <summary>
    ''' Returns a sorted list of all indexes of the  in  ignoring any "words" between two quotes (").
    ''' </summary>
    ''' <param name="target">The string to search.</param>
    ''' <param name="match">The string to match.</param>
    ''' <returns>A sorted list of all starting indexes that the string  was matched at.</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AllIndexesOf(target As String, match As String, startAt As Integer, stringSearchOption As Configuration.StringSearchOption) As SortedSet(Of Integer)
        ' This starts from every raw match. Below, matches are removed by their start index only,
        ' so a match that starts before a quote and runs into quoted text is kept.
        Dim ret As SortedSet(Of Integer) = AllIndexesOf(target, match, startAt)

        ' doSearchThroughStrings ignores quotes.
        If stringSearchOption = Configuration.StringSearchOption.doSearchThroughStrings Then
            Return ret
        End If

        Dim iStringArray() As Char = target.ToCharArray
        Dim iWithinString As Boolean = False
        Dim iPreviousCharacterWasQuote As Boolean = False
        ' Quote state always starts outside a string at startAt, so quotes before startAt have no
        ' effect.
        For iCounter = startAt To iStringArray.Length - 1
            'iWithinString will be set to true if a starting quote (") has been found and we are currently 
            'treating this whole section of the string as one big long string.
            If iStringArray(iCounter) = """" Then
                'Toggle the iwithinstring flag unless this section of the string has no oppening or closing quote
                If stringSearchOption = Configuration.StringSearchOption.findAllQuotesAreClosing OrElse (stringSearchOption = Configuration.StringSearchOption.doubleQuoteIsEscapeCharacter AndAlso iPreviousCharacterWasQuote) Then
                    ' findAllQuotesAreClosing flips on every quote. doubleQuoteIsEscapeCharacter
                    ' flips only on a quote that directly follows another, e.g. in a""b the flip
                    ' happens at index 2. Any other option never flips, so nothing is removed.
                    iWithinString = Not iWithinString
                Else
                    iPreviousCharacterWasQuote = True
                End If
            Else
                iPreviousCharacterWasQuote = False
            End If



            'If we're within a string at the moment then remove any index which was found from the ret
            If iWithinString AndAlso ret.Contains(iCounter) Then ret.Remove(iCounter)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns a sorted list of all indexes of the  in  ignoring any "words" between two quotes (").
    ''' </summary>
    ''' <param name="target">The string to search.</param>
    ''' <param name="match">The string to match.</param>
    ''' <returns>A sorted list of all starting indexes that the string  was matched at.</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AllIndexesOf(target As String, match As Char, startAt As Integer, stringSearchOption As Configuration.StringSearchOption) As SortedSet(Of Integer)
        If stringSearchOption = Configuration.StringSearchOption.doSearchThroughStrings Then
            ' Returns every match of the character, including those inside quotes.
            Return AllIndexesOf(target, match, startAt)
        End If

        Dim ret As New SortedSet(Of Integer)
        Dim iStringArray() As Char = target.ToCharArray
        Dim iWithinString As Boolean = False
        Dim iPreviousCharacterWasQuote As Boolean = False
        For iCounter = startAt To iStringArray.Length - 1
            Dim iCharacter As Char = iStringArray(iCounter)
            If iCharacter <> """" Then iPreviousCharacterWasQuote = False
            'iWithinString will be set to true if a starting quote (") has been found and we are currently 
            'treating this whole section of the string as one big long string.
            If iCharacter = """" Then
                'Toggle the iwithinstring flag unless this section of the string has no oppening or closing quote
                If stringSearchOption = Configuration.StringSearchOption.findAllQuotesAreClosing OrElse (stringSearchOption = Configuration.StringSearchOption.doubleQuoteIsEscapeCharacter AndAlso iPreviousCharacterWasQuote) Then
                    iWithinString = Not iWithinString
                Else
                    iPreviousCharacterWasQuote = True
                End If
            End If
            'If we're within a string at the moment then remove any index which was found from the ret
            If Not iWithinString AndAlso iCharacter = match Then ret.Add(iCounter)
        Next
        Return ret
    End Function
End Module
End Namespace
