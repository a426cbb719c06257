Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions to <see cref="String"/>
	''' </summary>
	''' <remarks></remarks>
	Public Module String_IndexOfX

		''' <inheritdoc cref="IndexOfX(String, Char(), Integer, StringSearchOption)"/>
		<Extension()> Public Function IndexOfX(target As String, match As Char,
																						startAt As Integer,
																						stringSearchOption As StringSearchOption) As Integer
			Return target.IndexOfX({match}, startAt, stringSearchOption)
		End Function

		''' <summary>
		''' Like IndexOf() but the search string can be in quotes so the function skips the substring within the quotes.
		''' </summary>
		''' <param name="target">The string that has to be searched</param>
		''' <param name="matches">The strings which to search in the target string</param>
		''' <param name="startAt">Index where the search has to be started</param>
		''' <param name="stringSearchOption">Indicates if the search should be done for string between quotes, all the string or ignored</param>
		''' <returns>The first occurence of the search string</returns>
		<Extension()> Public Function IndexOfX(target As String, matches As Char(),
																					 startAt As Integer,
																					 stringSearchOption As StringSearchOption) As Integer


			' NO Ignore strings in quotes
			If stringSearchOption = StringSearchOption.No AndAlso matches.Count = 1 Then
				' With No and one char this is plain IndexOf. With No and several chars, the loop
				' below acts as IndexOfAny.
				Return target.IndexOf(matches.Single, startAt)
			End If

			Dim foundOnAt As Integer = -1 'The search string was not found

			Dim loc1 As Char() = target.ToCharArray 'Read the string as a collection of characters

			Dim inString As Boolean = False 'Are we in a literal
			Dim curChar As Char 'The current character
			Dim curIsQuote As Boolean 'the current character is a quotation mark
			Dim prevIsQuote As Boolean = False 'the previous character is a qutation mark

			' The search starts outside a literal at startAt; quotes before startAt are not taken
			' into account.
			For i As Integer = startAt To loc1.Length - 1

				curChar = loc1(i)
				curIsQuote = (stringSearchOption <> StringSearchOption.No AndAlso curChar = """")

				'Raise flag if the found a quotation mark
				If curIsQuote Then
					' AndAlso binds tighter than OrElse, so BothQuotes toggles on every quote.
					' BothWithNestedLiterals toggles only on a quote right after another quote, so
					' "" toggles once and """ twice. Other options never toggle.
					If stringSearchOption = StringSearchOption.BothQuotes OrElse
						stringSearchOption = StringSearchOption.BothWithNestedLiterals AndAlso prevIsQuote Then
						inString = Not inString
					Else
						prevIsQuote = True
					End If
				Else
					prevIsQuote = False
				End If

				'If the search string is found, exit the search loop
				If Not inString AndAlso matches.Contains(curChar) Then
					foundOnAt = i
					Exit For
				End If

			Next i

			'Return the index where the search string was found
			Return foundOnAt

		End Function

	End Module
End Namespace
