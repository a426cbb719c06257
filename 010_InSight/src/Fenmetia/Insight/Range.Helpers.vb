Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Provides helper methods for Insight range extensions.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class RangeHelpers
        ''' <summary>
        ''' GetListItemSuffix and IsFormulaListItem spell out LI themselves rather than reading this
        ''' constant, so a change here must be made in all three places.
        ''' </summary>
        Public Const ListItemFormula As String = "LI"
        ''' <summary>
        ''' LockFormula and UnlockFormula write '.LOCKED(' literally. If this value and those
        ''' literals differ, locked formulas will not unlock.
        ''' </summary>
        Public Const LockedFormulaSuffix As String = ".LOCKED"

        ''' <summary>
        ''' Returns the prefix necessary to ensure that a list item is wrapped in a IF formula.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetListItemPrefix() As String
            ' The plain form always uses ',' as the separator, whatever the application's locale.
            Return GetListItemPrefix(",")
        End Function
        Friend Shared Function GetCultureSpecificListItemPrefix(application As IApplication) As String
            ' Uses the application's list separator, so where that is ';' the prefix is
            ' '=IF(TRUE;'.
            Return GetListItemPrefix(Convert.ToString(application.International(XlApplicationInternational.xlListSeparator)))
        End Function
        Private Shared Function GetListItemPrefix(listSeperator As String) As String
            Return "=IF(TRUE" & listSeperator
        End Function

        ''' <summary>
        ''' Returns the suffix necessary to ensure that a list item is wrapped in an IF formula.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetListItemSuffix() As String
            Return GetListItemSuffix(",")
        End Function
        Friend Shared Function GetCultureSpecificListItemSuffix(application As IApplication) As String
            ' Only the separator between the IF arguments follows the locale. The comma inside the
            ' quoted LI text is part of a string and stays a comma, e.g. ';"LI({0},{1})")'.
            Return GetListItemSuffix(Convert.ToString(application.International(XlApplicationInternational.xlListSeparator)))
        End Function
        Private Shared Function GetListItemSuffix(listSeperator As String) As String
            ' {0} and {1} are left in the text as format placeholders.
            Return listSeperator & """LI({0},{1})"")"
        End Function

        Private Shared Function Sanitise(target As String) As String
            If target Is Nothing Then Throw New ArgumentNullException("target")

            ' Strips quote characters next to brackets and commas, so '(""a' becomes '(a', then
            ' trims quotes from both ends. Each Replace works on the result of the one before, so
            ' reordering them changes what matches.
            Dim sanitised = target.Replace("("",", "(").Replace("(""""", "(").Replace(","",""", ",").Replace(","")", ")") _
                .Replace(""""")", """)").Replace(",""""""", ",""").Replace(""""","",", """").Replace(""",""", ",") _
                .Trim(""""c)

            Return sanitised
        End Function

        ''' <summary>
        ''' Replaces values in <paramref name="target"/> with new those specified in <paramref name="originalValues"/> with values from <paramref name="replaceWithValues"/>.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="originalValues"></param>
        ''' <param name="replaceWithValues"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ReplaceValues(target As String, originalValues As IDictionary(Of Integer, String),
                                              replaceWithValues As IDictionary(Of Integer, String)) As String
            ' Pairs originalValues with replaceWithValues by enumeration position, not by key.
            ' originalValues must therefore hold at least as many entries as replaceWithValues, in
            ' the same order, and its keys must be positions in target.
            Dim newTarget = target
            ' Running offset. It starts at -1 and then adds the net growth of newTarget, so each
            ' key is read as lying two characters past the last character of its value. For
            ' example, key 10 with old value 'abc' removes from 10 - 1 - 3 = 6. After 'xy' is
            ' inserted, the offset is -2 for the keys that follow.
            Dim lengthChange = -1
            For i As Integer = 0 To replaceWithValues.Values.Count - 1
                Dim oldParameter = originalValues.Values(i)
                Dim newParameter = replaceWithValues.Values(i)
                If oldParameter <> newParameter Then 'If the values are different.
                    Dim replacement = replaceWithValues.Values(i).Trim(""""c, ","c)
                    ' A change is applied only when there was no old value, or when the new value
                    ' differs once quotes and commas are trimmed and it also looks like an array,
                    ' an unqualified reference or text with a bracket group. Any other difference,
                    ' such as quoting alone, leaves target as it is.
                    If String.IsNullOrEmpty(oldParameter) OrElse (String_SingulariseDoubleQuotes.SingulariseDoubleQuotes(replacement) <> oldParameter.Trim(""""c, ","c) AndAlso
                        (UserValuesManager.IsArrayString(replacement) OrElse ExcelReferenceManager.IsUnqualifiedReference(replacement) OrElse
                        StringHelper.GetClosingBracketIndex(replacement, 0, StringSearchOption.CaseSensitive) > 0)) Then 'The user has updated a value here, a new text parameter or dependency.
                        'If values are the same but quoted differently we count it as unchanged.
                        'We also know that we are dealing with a user value because it changed and had quotes around it or a opening bracket
                        'in the string.

                        'Remove the original value.
                        If Not String.IsNullOrEmpty(oldParameter) Then
                            lengthChange -= oldParameter.Length
                            newTarget = newTarget.Remove(originalValues.Keys(i) + lengthChange, oldParameter.Length)
                        End If
                        ' With an empty old value nothing is removed, and the new text goes in at
                        ' the key plus the offset.
                        newTarget = newTarget.Insert(originalValues.Keys(i) + lengthChange, replacement)
                        lengthChange += replacement.Length
                    End If
                End If
            Next
            Return newTarget
        End Function

        ''' <summary>
        ''' Removes entries that are Nothing, empty, or a single operator or bracket character once
        ''' quotes are trimmed: '"&amp;"' goes, while '"x"' and 'ab' stay. Keys are gathered first
        ''' because removing from a dictionary while enumerating it throws.
        ''' </summary>
        Private Shared Sub RemoveExcelOperators(dictionary As IDictionary(Of Integer, String))
            'Remove entries that are operators
            Dim removeKeys As New List(Of Integer)

            For Each kvp In dictionary
                If Not String.IsNullOrEmpty(kvp.Value) Then
                    If kvp.Value.Trim(""""c).Length <> 1 Then
                        Continue For
                    End If
                    ' After the length check the trimmed value is one character long, so First
                    ' always finds a non-quote character.
                    If Not "&+-*/%^=<>()".ToCharArray.Contains(kvp.Value.First(Function(c) c <> """"c)) Then
                        Continue For
                    End If
                End If
                removeKeys.Add(kvp.Key)
            Next

            For Each key In removeKeys
                dictionary.Remove(key)
            Next
        End Sub
        ''' <summary>
        ''' Returns parameter texts of target keyed by position, in ascending order. hasPrefix adds
        ''' the parameters before startAt, and hasSuffix adds whatever follows the last closing
        ''' bracket.
        ''' </summary>
        Private Shared Function GetResolvedParameterValues(target As String, startAt As Integer, hasPrefix As Boolean, hasSuffix As Boolean) As IDictionary(Of Integer, String)
            Dim parameterIndexes As New SortedDictionary(Of Integer, String)
            If hasPrefix Then
                'We'll get everything between the initial bracket and the last CreateUserValue bracket.
                parameterIndexes.AddRange(StringHelper.GetParameterValues(target.Substring(0, startAt), 2, True, True))
            End If
            Dim indexes As SortedSet(Of Integer) = target.AllIndexesOf("("c, startAt, StringSearchOption.CaseSensitive)
            Dim lastParameterLastIndex As Integer = -1
            For Each index In indexes
                'Only get parameters for brackets after the previous close bracket or the startAt bracket.
                If lastParameterLastIndex < 0 OrElse index > StringHelper.GetClosingBracketIndex(target, lastParameterLastIndex + 1, StringSearchOption.CaseSensitive) Then
                    parameterIndexes.AddRange(StringHelper.GetParameterValues(target, index + 1, False, True))
                    lastParameterLastIndex = index
                End If
            Next
            ' Later steps search for the closing bracket from the last bracket read, not from the
            ' original startAt.
            startAt = lastParameterLastIndex


            If hasSuffix Then
                'We've reached the end of the parameters, there are no more close brackets, just a load of text or string.
                Dim lastIndex As Integer = StringHelper.GetClosingBracketIndex(target, startAt, StringSearchOption.CaseSensitive)
                If lastIndex < target.Length - 1 Then
                    'There is a part after the parameter part, that we haven't captured. It will either be a string or a formula.
                    'If its a formula there will be brackets, if its a string there are likely to be no brackets. So lets find out.
                    'Get rid of the end part of the parameters
                    lastIndex += target.Skip(lastIndex).TakeWhile(Function(c) "&+-*/%^=<>()".Contains(c)).Count
                    If lastIndex >= target.Length Then
                        'There is no end part.
                        parameterIndexes.Add(lastIndex + 1, Nothing)
                    Else
                        Dim endPart = target.Substring(lastIndex)
                        'if the last part is an excel operator then the following previously open bracket probably was a
                        'parameter, in which case GetResolvedParameterValues will deal with that.
                        If endPart.ToCharArray.Any(Function(c) "&+-*/%^=<>()".ToCharArray.Contains(c)) Then
                            startAt = target.IndexOf("(", lastIndex)
                            ' IndexOf returns -1 when no '(' follows. That is below lastIndex, so
                            ' the end part goes to the split below.
                            If startAt >= lastIndex Then
                                parameterIndexes.AddRange(StringHelper.GetParameterValues(target, startAt + 1, False, True))
                            Else
                                ' Splits on single-character operators, so each piece's key moves
                                ' on by its length plus one: 'a+bc-d' at position 10 gives 10 'a',
                                ' 12 'bc' and 15 'd'. Empty pieces between adjacent operators are
                                ' kept.
                                Dim endParts = endPart.Split("&+-*/%^=<>()".ToCharArray)
                                Dim partIndex = lastIndex
                                For Each part In endParts
                                    parameterIndexes.Add(partIndex, part)
                                    partIndex += (part.Length + 1)
                                Next
                            End If
                        Else
                            'There is no excel deliminator, so this is likely not part of the parameters.
                            parameterIndexes.Add(lastIndex, endPart)
                        End If
                    End If
                End If
            End If

            Return parameterIndexes
        End Function
        ''' <summary>
        ''' hasPrefix is cleared when the text before prefixIndex yields no parameters, so callers
        ''' must read it back after the call.
        ''' </summary>
        Private Shared Function GetUnresolvedParameterValues(target As String, prefixIndex As Integer, ByRef hasPrefix As Boolean) As IDictionary(Of Integer, String)
            'This method looks for something that indicates that a value has been set or checks for unknown formulas that
            'may have changed.

            Dim parameterIndexes As New SortedDictionary(Of Integer, String)

            If hasPrefix Then
                ' A negative prefixIndex means there is no prefix text.
                Dim prefixText = If(prefixIndex >= 0, target.Substring(0, prefixIndex), String.Empty)
                ' Parameters are read from just after 'CONCATENATE(', so the prefix text is
                ' expected to open with that call.
                Dim prefixSortedDictionary As New SortedDictionary(Of Integer, String)(StringHelper.GetParameterValues(prefixText, "CONCATENATE(".Length, False, True))
                If prefixSortedDictionary.Any Then
                    RemoveExcelOperators(prefixSortedDictionary)
                    parameterIndexes.AddRange(prefixSortedDictionary)
                Else
                    hasPrefix = False
                End If
            End If
            'Find out if anything in it has changed or a new dependancy added
            If prefixIndex >= 0 Then
                For Each param In StringHelper.GetParameterValues(target, prefixIndex + 1, False, True)
                    Dim paramText = param.Value
                    ' Wrapping the parameter in a string literal and evaluating it collapses
                    ' doubled quotes. A non-text result, or text with no operator or bracket,
                    ' keeps the raw parameter.
                    Dim concatenatedParamText = TryCast(ExcelProviders.SpreadsheetGearApplication.Evaluate("=CONCATENATE(""" & paramText & """)"), String)
                    If concatenatedParamText Is Nothing OrElse Not String_Contains.Contains(concatenatedParamText, DirectCast("&+-*/%^=<>()", IEnumerable(Of Char)), StringSearchOption.CaseSensitive) Then
                        parameterIndexes.Add(param.Key, paramText)
                    Else
                        'The value has been / is being edited and is no longer valid as a formula.
                        Dim paramIndexes = paramText.AllIndexesOf("(", paramText.IndexOf("("))
                        Dim concatenatedParamIndexes = concatenatedParamText.AllIndexesOf("(", concatenatedParamText.IndexOf("("))
                        Dim unlocked As String
                        If paramIndexes.Any Then
                            unlocked = Sanitise(paramText.Substring(paramText.IndexOf("(")))
                            Dim singularisedParameters As New SortedDictionary(Of Integer, String)(StringHelper.GetParameterValues(unlocked, 2,
                                                                                                    True, True))
                            'To avoid lengthy bug fixing and testing just do nothing if number of open brackets in each version doesn't match.
                            If paramIndexes.Count = concatenatedParamIndexes.Count Then
                                For j = 0 To paramIndexes.Count - 1
                                    Dim concatenatedOriginalValues As New Dictionary(Of Integer, String)
                                    'just get all the parameters for the new formula and fill in what we can with the original values,
                                    'actually anything not caught in here will be a simple value and getting it form this dictionary is OK.
                                    If singularisedParameters.Any Then
                                        concatenatedOriginalValues.AddRange(GetResolvedParameterValues(concatenatedParamText.Substring(0, concatenatedParamIndexes(j)),
                                                                     concatenatedParamText.IndexOf("("),
                                                                     singularisedParameters.Any, False))
                                    End If

                                    concatenatedOriginalValues.AddRange(GetResolvedParameterValues(concatenatedParamText, concatenatedParamIndexes(j),
                                                                 singularisedParameters.Any, False))
                                    Dim originalValues As New Dictionary(Of Integer, String)

                                    ' The singularised prefix values are used for the first
                                    ' bracket only, then cleared so that later passes use just
                                    ' each bracket's own parameters.
                                    If singularisedParameters.Any Then
                                        originalValues.AddRange(singularisedParameters)
                                        singularisedParameters.Clear()
                                    End If
                                    originalValues.AddRange(StringHelper.GetParameterValues(paramText, paramIndexes(j) + 1, False, True))

                                    ' ReplaceValues reads this dictionary by position for every
                                    ' replacement, so it runs only when this dictionary has at
                                    ' least as many entries.
                                    If concatenatedOriginalValues.Count >= originalValues.Count Then
                                        concatenatedParamText = ReplaceValues(concatenatedParamText, concatenatedOriginalValues, originalValues)
                                    End If

                                Next
                            End If
                        End If

                        ' Stores the evaluated, and possibly re-substituted, text rather than the
                        ' raw parameter.
                        parameterIndexes.Add(param.Key, concatenatedParamText)
                    End If
                Next
            End If
            Return parameterIndexes
        End Function
        Private Shared Function GetFormulaSplit(formula As String) As IEnumerable(Of String)
            'Walk through the formula, get the functions, get the formulas and whole function.
            ' return a split list of the formula strings.
            'e.g. SUM(1,2,"MAX(1,2)",3),IF(1,2,"",4)"
            'SUM,(,1,,,2,,,"MAX(1,2)",,,3,),;,IF,(,1,,,2,,,"",,,4,)

            Dim parts As New List(Of String)

            Dim functionBracketLocations As New SortedSet(Of Integer)
            For Each location In formula.AllIndexesOf("(", 0, StringSearchOption.CaseSensitive)
                ' Needs a character before every '(', because the character at location - 1 is
                ' read directly.
                Dim functionStart = location - 1
                Dim character = formula(functionStart)

                ' Only a '(' directly after a letter or digit counts as a function call. Grouping
                ' brackets and brackets after operators are skipped.
                If Char.IsLetter(character) OrElse Char.IsNumber(character) Then
                    'logic breaks if there is no space between arguments and formulas, e.g. =SUM(1,2)+MAX(3,7)
                    functionStart -= 1
                    character = formula(functionStart)
                    ' '.' ends the walk, so for 'SUM.LOCKED(' the recorded start is at 'LOCKED'.
                    While functionStart > 0 AndAlso (Char.IsLetter(character) OrElse Char.IsNumber(character))
                        functionStart -= 1
                        character = formula(functionStart)
                    End While

                    functionBracketLocations.Add(functionStart + 1)
                End If
            Next

            For index As Integer = 0 To functionBracketLocations.Count - 1
                Dim start = functionBracketLocations(index)
                ' Each function runs to the start of the next one, or to the end of the formula
                ' for the last.
                Dim [end] As Integer = If(start < functionBracketLocations.Max, functionBracketLocations(index + 1), formula.Length)
                ' Text before the first function is added once. Text between functions comes in as
                ' the previous function's suffix.
                Dim prefix As String = If(index = 0, formula.Substring(0, start), String.Empty)
                Dim firstBracket = formula.IndexOf("(", start)
                Dim closingBracket = StringHelper.GetClosingBracketIndex(formula, start)

                'nested functions result in the [end] index being after the closing bracket of the function.
                'ensure that we are dealing with the correct end function
                While closingBracket > [end]
                    ' Moving index here also moves the For loop on, so functions nested inside
                    ' this one get no entries of their own.
                    index += 1
                    [end] = If(index < functionBracketLocations.Count - 1, functionBracketLocations(index + 1), formula.Length)
                End While

                Dim suffix As String = formula.Substring(closingBracket, [end] - closingBracket)
                Dim functionName As String = formula.Substring(start, firstBracket - start)
                Dim formulaText As String = formula.Substring(firstBracket + 1, [end] - firstBracket - 1)

                Dim prefixParts As ICollection(Of String) = GetStringSplitByQuotesAndExcelOperators(prefix)
                Dim suffixParts As ICollection(Of String) = GetStringSplitByQuotesAndExcelOperators(suffix)

                parts.AddRange(prefixParts)
                parts.Add(functionName)
                parts.Add("(")
                Dim argumentParts As ICollection(Of String) = StringHelper.GetParameterValues(formula, firstBracket + 1).Values
                For j As Integer = 0 To argumentParts.Count - 1
                    ' A blank argument adds nothing, but the comma after it is still added.
                    If Not String.IsNullOrWhiteSpace(argumentParts(j)) Then
                        parts.Add(argumentParts(j))
                    End If

                    If j < argumentParts.Count - 1 Then
                        parts.Add(",")
                    End If
                Next
                parts.AddRange(suffixParts)

            Next
            Return parts
        End Function

        ''' <summary>
        ''' With an even, non-zero number of quotes, the even-numbered pieces of the quote split lie
        ''' outside quotes and are split on operators, brackets and commas. Odd-numbered pieces are
        ''' kept whole with their quotes restored, so 'a&amp;"x+y"' gives 'a', '&amp;' and '"x+y"'.
        ''' The capturing group keeps each delimiter as its own item, and empty items are dropped.
        ''' </summary>
        Private Shared Function GetStringSplitByQuotesAndExcelOperators(input As String) As ICollection(Of String)
            Dim parts As New List(Of String)
            Dim quoteLocations = input.AllIndexesOf("""")
            If quoteLocations.Any AndAlso quoteLocations.Count Mod 2 = 0 Then
                parts = New List(Of String)
                Dim quoteSplit As String() = input.Split(""""c)
                For i As Integer = 0 To quoteSplit.Count - 1
                    If i Mod 2 = 0 Then
                        parts.AddRange(Regex.Split(quoteSplit(i), "([&\+\-\*\/\%\^\=\<\>\(\),])").Where(Function(s) Not String.IsNullOrEmpty(s)).
                        ToArray)
                    Else
                        parts.Add("""" & quoteSplit(i) & """")
                    End If
                Next
            Else
                ' An odd quote count cannot be paired, so the text is split on operators whether
                ' or not they sit inside quotes.
                parts.AddRange(Regex.Split(input, "([&\+\-\*\/\%\^\=\<\>\(\),])").Where(Function(s) Not String.IsNullOrEmpty(s)))
            End If
            Return parts
        End Function

        ''' <summary>
        ''' Modifies formulas with a null reference to ensure that user values are always locked.
        ''' </summary>
        ''' <param name="formula">The null reference capable formula to update.</param>
        ''' <param name="value">The value parameter.</param>
        ''' <param name="formulaNames">The formula or formulas to *not* update.</param>
        ''' <returns>Returns a formula with a double reference, the second of which is the user value or text.</returns>
        ''' <remarks></remarks>
        Public Shared Function LockFormula(formula As String, value As Object, formulaNames As IEnumerable(Of String)) As String 'PUBLIC
            'Replace formula names with locked formulas.
            For Each functionName In formulaNames
                ' String.Replace is case-sensitive, so names must match the case used in the
                ' formula. Every occurrence is renamed, nested ones included.
                If formula.Contains(functionName & "(") Then
                    formula = formula.Replace(functionName & "(", functionName & ".LOCKED(")
                End If
            Next

            ' Every branch drops formula's first character with Substring(1), so formula must
            ' start with '='. The value becomes the IF's true branch and the renamed formula its
            ' false branch: '=SUM(A1)' with 5.5 and name SUM gives '=If(True,5.5,SUM.LOCKED(A1))'.
            If TypeOf value Is String Then
                Dim textValue As String = CType(value, String)
                ' A single string literal in a formula is limited to 255 characters, so longer
                ' text goes through ResolveLongString.
                If textValue.Length > 255 Then
                    Return "= If(True, " & FormatStringManager.ResolveLongString(String_DoubleDoubleQuotes.DoubleDoubleQuotes(textValue)) & ", " & formula.Substring(1) & ")"
                Else
                    ' Doubling the quotes keeps the text as one string literal inside the formula.
                    Return "= If(True, """ & String_DoubleDoubleQuotes.DoubleDoubleQuotes(textValue) & """, " & formula.Substring(1) & ")"
                End If
            ElseIf TypeOf value Is Integer AndAlso [Enum].IsDefined(GetType(xlError), value) Then
                ' Only a boxed Integer that matches a defined xlError value is written as an
                ' error. Other integers fall through to the invariant branch.
                Return "=If(True," & CStr(UserValuesManager.ResolveError(value)) & "," & formula.Substring(1) & ")"
            ElseIf TypeOf value Is Date Then
                Return "=If(True," & CType(value, DateTime).ToExcelDate & "," & formula.Substring(1) & ")"
            Else
                ' Invariant culture keeps '.' as the decimal mark whatever the locale. A Nothing
                ' value gives an empty true branch.
                Return "=If(True," & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture) & "," & formula.Substring(1) & ")"
            End If
        End Function

        ''' <summary>
        ''' Returns the section of the formula that contains the values and "<<<" & ">>>" characters.
        ''' </summary>
        ''' <param name="formula">The formula to get the section from.</param>
        ''' <returns>The section of the formula that we're interested in.</returns>
        ''' <remarks></remarks>
        Private Shared Function GetFormulaPartToUnlock(formula As String) As String
            ' With LockedFormulaType.None, the quote handling in the overload is skipped.
            Return GetFormulaPartToUnlock(formula, LockedFormulaType.None)
        End Function
        ''' <summary>
        ''' Returns the part after the IF's value argument, which is the locked formula, with any
        ''' text after the IF's closing bracket kept on the end.
        ''' </summary>
        Private Shared Function GetFormulaPartToUnlock(formula As String, lockedFormulaType As LockedFormulaType) As String
            Dim closingBracketIndex As Integer
            Dim suffix As String = ""
            ' Trimming '=', spaces and '@' also covers the '= If(True, ' form that LockFormula
            ' writes for text.
            Dim formulaPart As String = formula.TrimStart("="c, " "c, "@"c)
            '=IF(TRUE,"CONCATENATE("first String=","<<<CONCATENATE(">>>,

            closingBracketIndex = StringHelper.GetClosingBracketIndex(formulaPart, 0, StringSearchOption.CaseSensitive)
            'Resolve any fuction suffix.
            If closingBracketIndex > 0 And closingBracketIndex < formulaPart.Length - 1 Then
                suffix = formulaPart.Substring(closingBracketIndex + 1)
            End If

            'Strip out if part.
            formulaPart = formulaPart.Substring("IF(TRUE,".Length, formulaPart.Length - "=IF(TRUE,".Length)
            '"CONCATENATE(first String=","<<<CONCATENATE(">>>,

            closingBracketIndex = StringHelper.GetClosingBracketIndex(formulaPart, 0, StringSearchOption.CaseSensitive)

            ' The strip above subtracts the 9 characters of '=IF(TRUE,' from text that has already
            ' lost its '='. One extra character, the last one and normally the IF's closing
            ' bracket, is therefore dropped: 'IF(TRUE,5,X)' (12 characters) becomes '5,X'.
            Dim commaIndexes As SortedSet(Of Integer) = formulaPart.AllIndexesOf(","c, 0, StringSearchOption.CaseSensitive)
            If closingBracketIndex > 0 Then
                Dim bracketsIndex = formulaPart.IndexOfX("("c, 0, StringSearchOption.CaseSensitive)
                If bracketsIndex > 0 Then
                    ' Commas inside the first bracket group are ignored, so the first comma left
                    ' is the one after the value argument.
                    commaIndexes = New SortedSet(Of Integer)(From c In commaIndexes Where c < bracketsIndex Or c > closingBracketIndex)
                End If
            End If
            'formulaPart = "first String=","<<<CONCATENATE("Sum>>>,

            Dim index As Integer = commaIndexes.Min + 1
            ' Everything after that comma is kept, less the suffix length; then the suffix is put
            ' back after trimming.
            formulaPart = (formulaPart.Substring(index, formulaPart.Length - index - suffix.Length)).Trim & suffix
            'formulaPart = "first String=","<<<CONCATENATE("Sum>>>,"6"),"D5"

            Select Case lockedFormulaType
                ' For New and Beta parts, outer quotes are trimmed and doubled quotes made single.
                Case LockedFormulaType.[New], LockedFormulaType.Beta
                    formulaPart = String_SingulariseDoubleQuotes.SingulariseDoubleQuotes(formulaPart.Trim(""""c))
            End Select


            Return formulaPart

        End Function


        ''' <summary>
        ''' Indicates whether a formula has been modified to have default values
        ''' </summary>
        ''' <param name="formula">The formula to test</param>
        ''' <returns>True if the formula is Locked.</returns>
        ''' <remarks></remarks>
        Public Shared Function IsLockedFormula(formula As String) As Boolean 'PUBLIC
            Return GetLockedFormulaType(formula) <> LockedFormulaType.None
        End Function

        ''' <summary>
        ''' Indicates whether a formula has been modified to have default values
        ''' </summary>
        ''' <param name="formula">The formula to test</param>
        ''' <returns>The type of locked formula.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetLockedFormulaType(formula As String) As LockedFormulaType
            ' A locked formula starts with '=', and after leading '=', spaces and '@' it starts
            ' with IF(TRUE, in any case and ends with ')'. Beta and Old are tested before New, so
            ' a locked part beginning with CONCATENATE is never reported as New.
            If formula.StartsWith("=") AndAlso formula.TrimStart("="c, " "c, "@"c).StartsWith("IF(TRUE,", StringComparison.OrdinalIgnoreCase) AndAlso formula.EndsWith(")") Then
                Dim commaIndexes As Integer = formula.AllIndexesOf(",", 0, StringSearchOption.CaseSensitive).Count
                ' Two commas are the fewest an IF with a value and a formula can have.
                If commaIndexes >= 2 Then
                    Dim resolvedFormulaPart = GetFormulaPartToUnlock(formula)
                    If resolvedFormulaPart.StartsWith("CONCATENATE") Then
                        ' Takes the first CONCATENATE parameter that contains '('. When none does,
                        ' the result is Nothing and the formula is reported as Old.
                        resolvedFormulaPart = StringHelper.GetParameterValues(resolvedFormulaPart, "CONCATENATE(".Length).Values.OfType(Of String).FirstOrDefault(Function(s As String) s.Contains("("))
                        If Not String.IsNullOrWhiteSpace(resolvedFormulaPart) Then
                            If (resolvedFormulaPart.Contains("{") AndAlso resolvedFormulaPart.Contains("}")) OrElse
                                (resolvedFormulaPart.Contains("(") AndAlso resolvedFormulaPart.Contains(")")) Then
                                commaIndexes = resolvedFormulaPart.AllIndexesOf(",", 0, StringSearchOption.CaseSensitive).Count
                                ' Beta needs at least as many '{n}' placeholders as there are
                                ' commas in that parameter. For example, 'SUM({0},{1})' has two
                                ' placeholders and one comma.
                                If String_MatchesAny.AsCompiledRegex("\{\d+\}").Matches(resolvedFormulaPart).Count >= commaIndexes Then
                                    Return LockedFormulaType.Beta
                                End If
                            End If
                        End If
                        Return LockedFormulaType.Old
                    End If
                End If
                ' Counts the IF's parameters, read from just after its bracket. Three or more
                ' mark the formula as New.
                If IEnumerable_HasAtLeast.HasAtLeast(StringHelper.GetParameterValues(formula, formula.IndexOf("("c) + 1), 3) Then
                    'Both the true and false value parameters are present.
                    Return LockedFormulaType.[New]
                End If
            End If
            Return LockedFormulaType.None
        End Function


        ''' <summary>
        ''' Unlocks formula text so that it retaskes the user value.
        ''' </summary>
        ''' <param name="formula">The formula to unlock.</param>
        ''' <returns>The formula with the value hard coded.</returns>
        ''' <remarks></remarks>
        Public Shared Function UnlockFormula(formula As String) As String 'PUBLIC

            If formula Is Nothing Then Throw New ArgumentNullException("formula")
            Dim returnFormula As String
            Dim formulaType As LockedFormulaType = GetLockedFormulaType(formula)

            Dim formulaPart As String = GetFormulaPartToUnlock(formula)

            Select Case formulaType
                Case LockedFormulaType.None
                    'Should not have been called.
                    Throw New ArgumentException("Formula string not in expected format", "formula")
                ' For New, the extracted part is the original formula with each '.LOCKED(' turned
                ' back into '('.
                Case LockedFormulaType.[New]
                    'We're done already.
                    returnFormula = "=" & formulaPart.Replace(".LOCKED(", "(")
                Case LockedFormulaType.Beta
                    'The will always be a comma separated list of parameters and the first parameter will always be the "base string", it may be "CONCATENATE("*").
                    formulaPart = formulaPart.Substring("CONCATENATE".Length)
                    Dim parameters As ICollection(Of String) = StringHelper.GetParameterValues(formulaPart, 1).Values
                    formulaPart = parameters(0).Trim(""""c)
                    ' The first parameter is a format string filled from the rest. Literal braces
                    ' in it are held as '<<<' and '>>>' so that String.Format does not read them
                    ' as placeholders, and they are restored afterwards. Base 'SUM({0},{1})' with
                    ' A1 and B2 gives 'SUM(A1,B2)'. String.Format throws if the base names a
                    ' placeholder beyond the parameters supplied.
                    returnFormula = String.Format(formulaPart, parameters.Skip(1).Cast(Of Object).ToArray).Replace("<<<", "{").Replace(">>>", "}")
                Case LockedFormulaType.Old
                    Dim palindicesIndex As Integer
                    Dim openBracketIndex As Integer
                    Dim closeBracketIndex As Integer
                    Dim nextFunctionIndex As Integer
                    Dim hasPrefix As Boolean
                    Dim paramValues As IDictionary(Of Integer, String)
                    Dim resolvedFormula As String
                    Dim resolvedFormulaIndex As Integer
                    Dim reEvaluatedFormula As String
                    Dim lengthChange As Integer
                    Dim openFunctionBracketIndex As Integer

                    'Find the open bracket of the first formula.
                    'We need the test the character before a bracket as trunc( abs(.. above will pick up two brackets
                    'The second of this is the one we want.
                    palindicesIndex = "CONCATENATE(".Length
                    ' Scans from just after 'CONCATENATE(' to the first letter. The next '(' after
                    ' that letter belongs to the first function.
                    While palindicesIndex <= formulaPart.Length - 1
                        If Char.IsLetter(formulaPart(palindicesIndex)) Then
                            Exit While
                        End If
                        palindicesIndex += 1
                    End While
                    openFunctionBracketIndex = formulaPart.IndexOf("(", palindicesIndex)

                    closeBracketIndex = StringHelper.GetClosingBracketIndex(formulaPart, Math.Max(openFunctionBracketIndex, "CONCATENATE(".Length),
                                                                            StringSearchOption.CaseInsensitive)
                    'Find the first significant character.
                    Dim signifCharacter = "&+-*/%^=<>()".Replace(")", ",").ToCharArray
                    ' Operators, '(' and ',' count here. ')' is swapped for ',' because the search
                    ' starts on the function's own closing bracket, which would otherwise match at
                    ' once. A negative result means nothing follows the function.
                    nextFunctionIndex = If(closeBracketIndex >= 0, formulaPart.IndexOfAny(signifCharacter, closeBracketIndex), -1)

                    'We also need to test for the formula having a prefix before trying to replace the
                    'parameters and formulas to get the user value part specifically e.g. the "T/P, " in a psuedo
                    'number format like "T/P "0%" = 10%
                    hasPrefix = openFunctionBracketIndex > 0
                    ' The call may clear hasPrefix. It is recomputed below from the first key.
                    paramValues = GetUnresolvedParameterValues(formulaPart, openFunctionBracketIndex, hasPrefix)

                    ' paramValues must not be empty here, because First throws on an empty
                    ' dictionary.
                    Dim values = paramValues.First
                    ' A first parameter at or before the function's bracket means prefix text was
                    ' found.
                    hasPrefix = values.Key <= openFunctionBracketIndex

                    resolvedFormula = Nothing
                    lengthChange = 0
                    reEvaluatedFormula = "=" & String_SingulariseDoubleQuotes.SingulariseDoubleQuotes(formulaPart)
                    ' This loop body runs at most once, and only when nothing follows the
                    ' function. Exit While always leaves it after the first pass.
                    While nextFunctionIndex < 0
                        resolvedFormula = TryCast(ExcelProviders.SpreadsheetGearApplication.Evaluate(reEvaluatedFormula), String)
                        If resolvedFormula Is Nothing Then
                            For Each value In paramValues
                                'Ignore the one we already know is the valid value, but use the other as a back up in case we cannot get the value valid.
                                If value.Key > openFunctionBracketIndex Then
                                    Dim kvpValue As String = value.Value
                                    ' Candidates lie after the function bracket, hold two or more
                                    ' commas with no bracket group after the first, contain a
                                    ' letter or digit, and are not already quoted.
                                    If value.Key < If(nextFunctionIndex < 0, Integer.MaxValue, nextFunctionIndex) AndAlso
                                        kvpValue IsNot Nothing AndAlso
                                        IEnumerable_HasAtLeast.HasAtLeast(kvpValue.Where(Function(c) c = ","), 2) AndAlso
                                        StringHelper.GetClosingBracketIndex(value.Value, value.Value.IndexOf(",")) = -1 AndAlso
                                        value.Value.Any(Function(c) Char.IsLetterOrDigit(c)) AndAlso
                                        Not (value.Value.StartsWith("""") AndAlso
                                              value.Value.EndsWith("""")) Then
                                        'Re-instate missing quotes around strings from between the value section of the parameters.
                                        Dim stringIndex = value.Value.IndexOf(",")
                                        ' Quotes go around the text between the leading comma run
                                        ' and the last comma. The second insert uses an index from
                                        ' the original string, so it lands just before that comma:
                                        ' ',,abc,' becomes ',,"abc",'.
                                        Dim start = stringIndex + value.Value.Skip(stringIndex).TakeWhile(Function(c) c = ",").Count
                                        Dim [end] = value.Value.LastIndexOf(","c) + 1
                                        Dim resolvedPartValue As String = value.Value.Insert(start, """").Insert([end], """")
                                        ' Same offset bookkeeping as ReplaceValues, but starting
                                        ' at 0. Removal begins at the key minus the value's length
                                        ' plus the growth so far, so each key is taken as the
                                        ' index just past its value.
                                        lengthChange -= value.Value.Length
                                        reEvaluatedFormula = reEvaluatedFormula.Remove(value.Key + lengthChange, value.Value.Length)
                                        reEvaluatedFormula = reEvaluatedFormula.Insert(value.Key + lengthChange, resolvedPartValue)
                                        lengthChange += resolvedPartValue.Length
                                    End If
                                End If
                            Next
                            resolvedFormula = TryCast(ExcelProviders.SpreadsheetGearApplication.Evaluate(reEvaluatedFormula), String)
                        End If
                        Exit While
                    End While

                    'Slash out all paren groupings.
                    Dim parIndices As List(Of String)
                    ' When braces are present, the parameters come from the CONCATENATE call
                    ' itself. Otherwise they come from a plain comma split of the text.
                    If reEvaluatedFormula.Contains("{") AndAlso reEvaluatedFormula.Contains("}") Then
                        parIndices = StringHelper.GetParameterValues(formulaPart, "CONCATENATE(".Length, False, True).Values.ToList
                    Else
                        'Assumes that any comma present after the first brackets is a parameter delimiter.
                        parIndices = reEvaluatedFormula.Split(CChar(",")).ToList
                    End If

                    For i As Integer = 0 To parIndices.Count - 1
                        ' References and array strings are quoted so that evaluation keeps them as
                        ' text instead of resolving them.
                        If ExcelReferenceManager.IsUnqualifiedReference(parIndices(i)) OrElse UserValuesManager.IsArrayString(parIndices(i)) Then
                            parIndices(i) = """" & parIndices(i) & """"
                        End If
                        ' Puts back the commas that the split removed.
                        If i < parIndices.Count - 1 Then
                            parIndices(i) &= ","
                        End If
                    Next

                    If reEvaluatedFormula.Contains("{") AndAlso reEvaluatedFormula.Contains("}") Then
                        reEvaluatedFormula = String.Concat(parIndices)
                        resolvedFormula = TryCast(ExcelProviders.SpreadsheetGearApplication.Evaluate(reEvaluatedFormula), String)
                    Else
                        reEvaluatedFormula = String.Concat(parIndices)
                        resolvedFormula = TryCast(ExcelProviders.SpreadsheetGearApplication.Evaluate(reEvaluatedFormula), String)
                        If resolvedFormula IsNot Nothing Then
                            'no need to strip out brackets, this should evaluate.
                            Return resolvedFormula
                        End If
                    End If
                    If resolvedFormula IsNot Nothing Then
                        ' Finds the first '(' at or after the first bracket or letter past index
                        ' 0. Index 0 itself is never examined.
                        resolvedFormulaIndex = resolvedFormula.Length - 1
                        openBracketIndex = 1
                        While openBracketIndex <= resolvedFormulaIndex
                            Select Case resolvedFormula(openBracketIndex)
                                Case "("c
                                    Exit While
                                Case Else
                                    If Char.IsLetter(resolvedFormula(openBracketIndex)) Then
                                        Exit While
                                    End If
                            End Select
                            openBracketIndex += 1
                        End While
                        openBracketIndex = resolvedFormula.IndexOf("(", openBracketIndex)
                        If openBracketIndex >= 0 Then
                            Dim resolvedParameterValues = GetResolvedParameterValues(resolvedFormula, openBracketIndex, hasPrefix, False)

                            ' ReplaceValues reads resolvedParameterValues by position for every
                            ' entry of paramValues.
                            formulaPart = ReplaceValues(resolvedFormula, resolvedParameterValues, paramValues)
                        Else
                            ' With no bracket in the evaluated text, the original formula is
                            ' returned whole.
                            formulaPart = formula
                        End If
                    Else
                        ' Evaluation gave no text, so the CONCATENATE parameters are rebuilt one
                        ' by one.
                        parIndices = StringHelper.GetParameterValues(formulaPart, "CONCATENATE(".Length, False, True).Values.ToList

                        Dim i As Integer = 0
                        While i < parIndices.Count
                            Dim parIndice As String = parIndices(i)
                            Dim parIndiceText = parIndice.Trim(""""c)

                            If parIndiceText.StartsWith("(") AndAlso parIndiceText.EndsWith(")") Then
                                'The parameter is likely to be a function call in brackets.
                                Dim indiceParts As List(Of String) = StringHelper.GetParameterValues(parIndices(i), 1, False, True).Values.ToList
                                'The reason for the count = 1 test is that if count = 1 then the opening brackets were not a function, 
                                '     they were some numeric or string grouping
                                If indiceParts.Count > 1 Then
                                    'remove the comma separated parameter that includes brackets.
                                    parIndices.RemoveAt(i)
                                    'add single parameters to the list in their place.
                                    'add brackets to ensure function behaves as expected.
                                    indiceParts.Insert(0, "(")
                                    indiceParts.Add(")")
                                    'put them where the parameter was in reverse, we're inserting them all at the same place.
                                    For j As Integer = indiceParts.Count - 1 To 0 Step -1
                                        parIndices.Insert(i, indiceParts(j))
                                    Next
                                    'Increment the counter by the number of items (decremented by 2 as the additional open and close brackets froma partially applied function).
                                    i += indiceParts.Count - 2
                                End If
                            End If
                            ' After n values are split out, n + 2 items sit at i to i + n + 1. The
                            ' earlier step plus this one land on the closing ')' item, which fails
                            ' the bracket test, so the new items are not split again. With three
                            ' values, the counter moves from i to i + 4.
                            i += 1
                        End While


                        formulaPart = String.Empty
                        For Each parIndice As String In parIndices
                            Dim base As String = Nothing
                            If parIndice.Contains(",") Then
                                ' Only parameters that contain commas are evaluated. The rest go
                                ' straight to Sanitise.
                                reEvaluatedFormula = "=CONCATENATE(" & parIndice & ")"
                                resolvedFormula = TryCast(ExcelProviders.SpreadsheetGearApplication.Evaluate(reEvaluatedFormula), String)
                                If resolvedFormula IsNot Nothing Then
                                    Dim parameterResolvedValues = GetResolvedParameterValues(resolvedFormula, 0, False, False)
                                    ' Values are substituted only when the counts match, because
                                    ' ReplaceValues pairs them by position.
                                    If parameterResolvedValues.Count = paramValues.Count Then
                                        base = ReplaceValues(resolvedFormula, parameterResolvedValues, paramValues)
                                    End If
                                End If
                            End If
                            ' In Visual Basic, comparing a string with Nothing using '=' treats
                            ' Nothing as an empty string, so an empty result is sanitised as well.
                            If base = Nothing Then
                                base = Sanitise(parIndice)
                            End If
                            formulaPart &= base
                        Next
                    End If
                    returnFormula = formulaPart
            End Select

            Return returnFormula


        End Function

        ''' <summary>
        ''' Indicates whether the two ranges have equal values.
        ''' </summary>
        ''' <param name="ranges">The first ranges</param>
        ''' <param name="compareToRanges">The compare to range.</param>
        ''' <returns>True if the ranges are equal.</returns>
        ''' <remarks></remarks>
        Friend Shared Function AreRangeValuesEqual(ranges As IEnumerable(Of IRange), compareToRanges As IEnumerable(Of IRange)) As Boolean
            'Loop through each and make sure that they are equal
            Dim equal As Boolean = ranges.Count = compareToRanges.Count
            ' Lists of different lengths are unequal. Otherwise the ranges are paired by position.
            If equal Then
                For i As Integer = 0 To ranges.Count - 1
                    ' Values are compared with Equals on the boxed values, so the same number held
                    ' as Double on one side and Integer on the other counts as unequal. A
                    ' multi-cell value compares by array reference. Nothing equals only Nothing.
                    If ranges(i).Value(XlRangeValueDataType.xlRangeValueDefault) IsNot Nothing Then
                        equal = (ranges(i).Value(XlRangeValueDataType.xlRangeValueDefault)).Equals(compareToRanges(i).Value(XlRangeValueDataType.xlRangeValueDefault))
                    Else
                        equal = compareToRanges(i).Value(XlRangeValueDataType.xlRangeValueDefault) Is Nothing
                    End If
                    If Not equal Then Exit For
                Next
            End If
            Return equal
        End Function

        ''' <summary>
        ''' Searches through the workbooks on the worksheet containing the passed in range
        ''' for formulas that reference the passed in range
        ''' </summary>
        ''' <param name="range">The range to search for reference to.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function FindCellsReferencingRange(range As IRange) As IList(Of IRange)
            ' Hits are not de-duplicated, so a cell matched by several search strings is listed
            ' once per string.
            Dim foundCells As New List(Of IRange)
            Dim cellsStrings As IList(Of String) = New List(Of String)

            Dim cell As IRange
            ' A single cell gives its four reference forms. A block gives every pairing of its
            ' first and last cell's forms, 16 strings such as 'B2:$C3'.
            If range.Cells.Count = 1 Then
                cellsStrings = GetCellSearchStrings(range)
            Else
                Dim cell1 = range.Cells(1)
                Dim cell2 = range.Cells(range.Cells.Count)

                Dim cell1Strings = GetCellSearchStrings(cell1)
                Dim cell2Strings = GetCellSearchStrings(cell2)

                For Each startStr As String In cell1Strings
                    For Each endStr As String In cell2Strings
                        cellsStrings.Add(startStr & ":" & endStr)
                    Next
                Next
            End If

            'UsedRange can return erroneous results when last cell in a worksheet has a formula in it.
            'See http://support.microsoft.com/kb/244435 for more information.

            cell = Nothing
            For Each searchText In cellsStrings
                For Each sheet In range.Worksheet.Parent.Worksheets 'There is no range.Parent, so we'll have to improvise.
                    ' Searches formula text with partial matching in the used range of every sheet
                    ' in the workbook.
                    cell = sheet.UsedRange.Find(searchText, [after]:=Nothing, LookIn:=XlFindLookIn.xlFormulas, LookAt:=XlLookAt.xlPart)
                    If cell IsNot Nothing Then
                        'Pick up each found cell until one of the addresses loops back around.
                        Dim firstLoopAddress As String = cell.Address(RowAbsolute:=True, ColumnAbsolute:=True,
                                                                      ReferenceStyle:=XlReferenceStyle.xlA1)
                        If FormulaContainsReference(cell, searchText) Then foundCells.Add(cell)
                        ' FindNext wraps round to the first hit, so the loop stops when that
                        ' address comes back.
                        cell = sheet.UsedRange.FindNext(cell)
                        While cell IsNot Nothing AndAlso (cell.Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1) <> firstLoopAddress)
                            If FormulaContainsReference(cell, searchText) Then foundCells.Add(cell)
                            cell = sheet.UsedRange.FindNext(cell)
                        End While
                    End If
                Next

            Next

            Return foundCells

        End Function

        Private Shared Function FormulaContainsReference(cell As IRange, searchText As String) As Boolean
            Dim formula = IRange_FormulasString.FormulaString(cell)
            Return formula IsNot Nothing AndAlso
                Regex.IsMatch(formula, "(?<![A-Za-z0-9$])" & Regex.Escape(searchText) & "(?![A-Za-z0-9])")
        End Function

        ''' <summary>
        ''' Returns the possible combinations of absolute addresses that can be used to reference the passed in cell.
        ''' </summary>
        ''' <param name="cell">The cell to get the addresses for</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetCellSearchStrings(cell As IRange) As IList(Of String)
            If cell Is Nothing Then Throw New ArgumentNullException("cell")
            ' Only a single cell is accepted, since one address per form is built.
            If cell.Count > 1 Then Throw New ArgumentException("Range passed in must be a single cell.", "cell")

            Dim returnValue As New List(Of String)

            ' Column 28, row 5 gives 'AB5', '$AB5', 'AB$5' and '$AB$5'.
            Dim excelColumnName As String = GetExcelColumnName(cell.Column)
            Dim rowNumber = cell.Row
            returnValue.Add(excelColumnName & rowNumber) 'relative Column and row
            returnValue.Add("$" & excelColumnName & rowNumber) 'absolute Column and relative row
            returnValue.Add(excelColumnName & "$" & rowNumber) 'relative Column and absolute row
            returnValue.Add("$" & excelColumnName & "$" & rowNumber) 'absolute Column and row

            Return returnValue

        End Function

        ''' <summary>
        ''' Gets the corresponding column letter for the passed in number, e.g. 1 = "A", 2 -"B", etc..
        ''' </summary>
        ''' <param name="columnNumber">The column number to determine the name of</param>
        ''' <returns>The column name</returns>
        ''' <remarks></remarks>
        Friend Shared Function GetExcelColumnName(columnNumber As Integer) As String
            Dim dividend As Integer = columnNumber
            Dim columnName As String = String.Empty
            Dim modulo As Integer
            While dividend > 0
                ' Bijective base 26: subtracting 1 before Mod maps 1 to 26 onto A to Z. For 28, 27
                ' Mod 26 = 1 gives 'B', then (28 - 1) \ 26 = 1 gives 'A', so the result is 'AB'.
                ' 26 gives 'Z'. Zero or a negative input gives an empty string.
                modulo = ((dividend - 1) Mod 26)
                columnName = Convert.ToChar(65 + modulo).ToString & columnName
                dividend = (dividend - modulo) \ 26
            End While
            Return columnName

        End Function

        ''' <summary>
        ''' Determines if the passed in range only has no or only blank values.
        ''' </summary>
        ''' <param name="target">The range to check for a blank value</param>
        ''' <returns>Returns True if the range is empty.</returns>
        ''' <remarks></remarks>
        Friend Shared Function IsEmptyRange(target As IRange) As Boolean

            Dim isBlank As Boolean = True
            Dim newValue As Object = target.Value(XlRangeValueDataType.xlRangeValueDefault)

            If newValue Is Nothing Then
                isBlank = True
            ElseIf TypeOf newValue Is System.Collections.ICollection Then
                ' A multi-cell value comes back as a collection. Any non-Nothing item, an empty
                ' string included, makes the range non-blank.
                For Each item As Object In DirectCast(newValue, System.Collections.ICollection)
                    If item IsNot Nothing Then
                        isBlank = False
                        Exit For
                    End If
                Next
            Else
                isBlank = False
            End If
            Return isBlank
        End Function

        ''' <summary>
        ''' Searches the names collection for a name on the same sheet with a Namevalue that overlaps with the range.
        ''' </summary>
        ''' <param name="range">The range to use to look for the name in the collection.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDataObject(range As IRange) As DataObject

            ' Only names between the two bounds passed are enumerated. The first destination name
            ' whose range overlaps wins, and Nothing is returned when none does.
            For Each name As IName In IEnumerable_Names.GetEnumerable(range.Worksheet.Names, "xdif", "xdif99999999999999999")
                If NameManager.NameIsDestinationRange(name) Then
                    Dim nameManéger As New NameManager(name)
                    If range.Intersects(name.RefersToRange) Then
                        Return nameManéger.GetDataObject
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Searches the names collection for names applied to the workheet that contains the passed in range that have sources ranges
        ''' connected to the passed in range. Returns a collection of the DataObjects created from these sources.
        ''' </summary>
        ''' <param name="range">The range to intersect with other named sources ranges</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetDataObjects(range As IRange) As IEnumerable(Of DataObject)
            Dim dataObjects As New List(Of DataObject)

            For Each name As IName In range.Worksheet.Names
                If NameManager.NameIsDestinationRange(name) Then
                    Dim nameManéger As New NameManager(name)

                    'Make sure that the destinationranges with fixed sizes or no absolute dimentions get modified.
                    If Not NameManager.FixedDestinationRangeNames.Contains(name.Name) Then
                        ' This search also rewrites destination names not yet in
                        ' FixedDestinationRangeNames, whether or not they overlap range.
                        nameManéger.FixDestinationRangeName(name)
                    End If

                    ' Unlike GetDataObject, every overlapping destination is collected.
                    If ExcelProviders.Application.Intersect(range, name.RefersToRange) IsNot Nothing Then
                        'The source name refers to objects that inter the from range.
                        dataObjects.Add(nameManéger.GetDataObject)
                    End If
                End If
            Next
            Return dataObjects
        End Function


        ''' <summary>
        ''' Tests if the range provided is an Insight Validation List range.
        ''' </summary>
        ''' <param name="target">We target the second column as the first dropdown merges and labels the range to make it more user friendly.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsValidationList(target As IRange) As Boolean
            Dim destinationRangeName = DestinationRangeHelpers.GetDestinationRangeName(target)
            ' A range with no destination name is never a validation list.
            If destinationRangeName Is Nothing Then
                Return False
            End If
            Dim nameManager As New NameManager(destinationRangeName)

            Return nameManager.GetObjectType = XDIFObjectType.ValidationList

        End Function

#Region "AllDepedents"
        ''' <summary>
        ''' Good o find all ponder Values that are dependent on this value
        ''' </summary>
        ''' <param name="reference">The reference to find the dependent user values on.</param>
        ''' <returns></returns>
        ''' <remarks>Algorithm depends on the existence of a Refresh Spinner UI that signals the end of a refresh cycle.</remarks>
        Friend Shared Function FindAllDependentUserValues(reference As IRange) As IList(Of IRange)
            ' Adds the reference itself when workbook user values depend on it, then every
            ' single-cell target of its dependent arrows. Any exception inside the Try is
            ' discarded and the results found so far are returned. Arrows are hidden and the
            ' cloned objects disposed in Finally.
            Dim app As IApplication = reference.Application
            'Show arrows and and then remove arrows and address these ranges
            Dim results As New List(Of IRange)
            If reference IsNot Nothing Then
                Dim sourceSheet As IWorksheet = Nothing
                Dim oldSelection As IRange = Nothing
                Dim targetSheet As IWorksheet = Nothing

                ' Start time for the trace timings, reset after each stage.
                Dim autoAnyway = Now
                Try
                    ' The cloned worksheet objects belong to this method and are disposed in
                    ' Finally.
                    sourceSheet = reference.Worksheet.Clone()
                    Dim sourceAddress As String = "='" & sourceSheet.Name & "'!" &
                                                  reference.Address(RowAbsolute:=True,
                                                                    ColumnAbsolute:=True,
                                                                    ReferenceStyle:=XlReferenceStyle.xlA1)

                    'We'll do the local stuff first.
                    reference.ShowDependents(False)
                    System.Diagnostics.Trace.WriteLine(
                        "Dependents shown in " & Now.Subtract(autoAnyway).TotalSeconds.ToString("0.00") &
                        "s", "Verbose")
                    autoAnyway = Now

                    If NameManager.GetWorkbookDependantUserValues(reference).Count > 0 Then
                        results.Add(reference)
                    End If

                    System.Diagnostics.Trace.WriteLine(
                        "Found local dependents in " & Now.Subtract(autoAnyway).TotalSeconds.ToString("0.00") &
                        "s", "Verbose")
                    autoAnyway = Now

                    'Had some clipboard issues with select, but restoring the
                    'selection before exit seems to have fixed that issue.
                    Dim currentSelection = TryCast(app.Selection, IRange)

                    If currentSelection IsNot Nothing Then
                        oldSelection = currentSelection.Clone
                    End If

                    Dim activeSheet As IWorksheet = app.ActiveSheet

                    targetSheet = activeSheet.Clone()

                    Dim arrowId As Integer = 0
                    arrowId = 1
                    ' The Integer.MaxValue bound never ends this loop. It ends through Exit Do:
                    ' when NavigateArrow throws past the last arrow, or when a target is the
                    ' source cell or more than one cell.
                    Do
                        Dim targetRange As IRange = Nothing
                        Try
                            targetRange = reference.NavigateArrow(False, arrowId)
                        Catch ex As Exception
                            Exit Do
                        End Try

                        If targetRange IsNot Nothing Then
                            Using tempSheet = targetRange.Worksheet.Clone()
                                Using tempR = targetRange.Clone()
                                    If "='" & tempSheet.Name & "'!" & targetRange.Address(RowAbsolute:=True,
                                                                                          ColumnAbsolute:=True,
                                                                                          ReferenceStyle:=XlReferenceStyle.xlA1) <>
                                        sourceAddress And
                                        tempR.Count = 1 Then
                                        results.Add(targetRange)
                                    Else
                                        Exit Do
                                    End If
                                End Using
                            End Using
                        End If
                        arrowId += 1
                    Loop While arrowId <= Integer.MaxValue
                    ' Reselects the sheet that was active, then the earlier selection, while the
                    ' arrows are still shown.
                    If oldSelection IsNot Nothing Then
                        targetSheet.Select(Replace:=True)
                        oldSelection.Select()
                    End If

                    System.Diagnostics.Trace.WriteLine(
                        "Found other dependents in " & Now.Subtract(autoAnyway).TotalSeconds.ToString("0.00") & "s",
                        "Verbose")
                    autoAnyway = Now

                Catch ex As Exception

                Finally
                    ' Runs even after an exception, so the tracer arrows are hidden again.
                    reference.ShowDependents(True)

                    System.Diagnostics.Trace.WriteLine(
                        "Dependents hidden in " & Now.Subtract(autoAnyway).TotalSeconds.ToString("0.00") & "s",
                        "Verbose")

                    If oldSelection IsNot Nothing Then
                        DirectCast(oldSelection, IDisposable).Dispose()
                    End If

                    If targetSheet IsNot Nothing Then
                        DirectCast(targetSheet, IDisposable).Dispose()
                    End If

                    If sourceSheet IsNot Nothing Then
                        DirectCast(sourceSheet, IDisposable).Dispose()
                    End If
                End Try
            End If
            Return results
        End Function

        ''' <summary>
        ''' Finds all dependents from the specified range.
        ''' </summary>
        ''' <param name="range">The range to apply the operation to</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function FindAllDependents(range As IRange) As IDictionary(Of String, IRange)
            ' Starts at level 1, so calculation is switched to manual for the whole walk unless it
            ' is already manual.
            Return FindAllDependents(range, 1)

        End Function

        ''' <summary>
        ''' Finds all Dependents from the specified range.
        ''' </summary>
        ''' <param name="range">The range to apply the operation to.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function FindDirectDependents(range As IRange) As IDictionary(Of String, IRange)
            ' maxLevel 1 stops recursion, so only the first level of arrows is read.
            Return FindAllDependents(range, 1, 1)

        End Function
        ''' <summary>
        ''' Finds all np Dependents from the specified range.
        ''' </summary>
        ''' <param name="range">The range to apply the operation to.</param>
        ''' <param name="level">The level of depth used to find the dependents.</param>
        ''' <returns></returns>
        ''' <remarks>This method uses tracer arrows, so it only gets dependents that the application has
        ''' determined that they exist.
        ''' Where there is no tracer arrow provided and the formula contains a cross sheet reference the dependent 
        ''' will be found but no a second level update will occur until the formula within that dependent is re-evaluated.</remarks>
        Private Shared Function FindAllDependents(range As IRange, level As Integer, Optional maxLevel As Integer = Int32.MaxValue) As IDictionary(Of String, IRange)

            ' A protected sheet gives an empty result.
            Dim returnList As New Dictionary(Of String, IRange)

            'With respect to invoking views you cannot work reliably with cleared or hidden arrows, 
            'so you cannot modify Excel through views while esolving arrows, 
            'i.e. when invoking views you cannot modify Excel or a recursive error will occur.
            'You can however delay the view until after the SnapshotState.RestoreState.
            'You could also just not restore selection but just clear all the arrows, invoke views, then restore arrows.

            If Not range.Worksheet.ProtectContents Then

                Dim excelState As New ExcelStateManager(False)
                'We cannot change calculation mode on precedent/dependant level unless we're in manual mode, otherwise
                'an already calculated workbook that has not been modified in between the two operations will not register
                'as changed at this level.
                If level = 1 AndAlso Not ExcelStateManager.IsManualCalculation Then
                    excelState.SetToManual()
                Else
                    excelState.RestoreSelection = False
                    excelState.SnapshotState()
                End If

                excelState.SwitchSheetsOnRestore = True

                Dim sourceWorkbook = range.Worksheet.Parent
                Dim sourceAddress As String
                'Show arrows and and then remove arrows and address these ranges
                range.ShowDependents(False)
                ExcelStateManager.Sleep()

                Dim app As IApplication = DirectCast(range, IExcelObject).Application
                Dim arrowtId As Integer = 0
                arrowtId = 1
                ' Ends when NavigateArrow throws past the last arrow, at the first arrow into
                ' another workbook, or at a target that overlaps range.
                Do
                    Dim targetRange As IRange = Nothing
                    Try
                        targetRange = range.NavigateArrow(False, arrowtId)
                    Catch ex As Exception
                        Exit Do
                    End Try

                    ' The source workbook is reactivated before stopping at an arrow into another
                    ' workbook.
                    If targetRange.Worksheet.Parent.Name <> sourceWorkbook.Name Then
                        sourceWorkbook.Activate()
                        Exit Do
                    End If
                    If targetRange IsNot Nothing Then
                        Using tempSheet = targetRange.Worksheet.Clone()
                            ' Keys are sheet-qualified absolute addresses with quotes in the sheet
                            ' name doubled, e.g. ='Q1''s'!$B$2. The first range found for a key is
                            ' the one kept.
                            sourceAddress = "='" & tempSheet.Name.Replace("'", "''") & "'!" &
                                            targetRange.Address(RowAbsolute:=True,
                                                                ColumnAbsolute:=True,
                                                                ReferenceStyle:=XlReferenceStyle.xlA1)
                            Using intersection = targetRange.Clone()
                                If app.Intersect(range, targetRange) Is Nothing Then
                                    If Not returnList.ContainsKey(sourceAddress) Then
                                        returnList.Add(sourceAddress, targetRange)
                                    End If
                                    If level < maxLevel Then
                                        ' A single-cell target is followed directly. A block is
                                        ' followed cell by cell over the part inside its sheet's
                                        ' used range.
                                        If intersection.Count = 1 Then
                                            For Each dependent In FindAllDependents(targetRange, level + 1, maxLevel)
                                                If Not returnList.ContainsKey(dependent.Key) Then returnList.Add(
                                                    dependent.Key, dependent.Value)
                                            Next
                                        Else
                                            For Each cell As IRange In app.Intersect(intersection, tempSheet.UsedRange)
                                                For Each dependent In FindAllDependents(cell, level + 1, maxLevel)
                                                    If Not returnList.ContainsKey(dependent.Key) Then returnList.Add(
                                                        dependent.Key, dependent.Value)
                                                Next
                                            Next
                                        End If
                                    End If
                                Else
                                    Exit Do
                                End If
                            End Using
                        End Using
                    End If
                    arrowtId += 1
                Loop While arrowtId <= Integer.MaxValue

                range.ShowDependents(True)
                ExcelStateManager.Sleep() 'Wait for any auto filter views to be invoked.
                excelState.RestoreState()

            End If

            Return returnList

        End Function

        ''' <summary>
        ''' Good to find all Precedent ponder Values that are precedent to this value
        ''' </summary>
        ''' <param name="range"></param>
        ''' <returns></returns>
        ''' <remarks>Algorithm depends on the existence of a Refresh Spinner UI that signals the end of a refresh cycle.</remarks>
        Public Shared Function FindAllPrecedents(range As IRange) As IDictionary(Of String, IRange)
            ' One cache is shared by all areas, so a cell reached from several areas is traced
            ' once. A later area overwrites an earlier area's entry for the same key.
            Dim returnList As New Dictionary(Of String, IRange)

            Dim cache As New PrecedentCache
            For Each area As IRange In range.Areas
                ' Each area is excluded from its own results.
                For Each precedent In FindAllPrecedents(area, 1, cache, New RangeInfo(area))
                    returnList(precedent.Key) = precedent.Value
                Next
            Next
            Return returnList
        End Function

        ''' <summary>
        ''' Good to find all Precedent ponder Values that are precedent to this value
        ''' </summary>
        ''' <param name="range"></param>
        ''' <param name="level">The depth of the current search.</param>
        ''' <param name="cache">The cache of already resolved precedents.</param>
        ''' <param name="excludeRange">The range whose cells are not returned as precedents.</param>
        ''' <returns></returns>
        ''' <remarks>Algorithm depends on the existence of a Refresh Spinner UI that signals the end of a refresh cycle.</remarks>
        Public Shared Function FindAllPrecedents(range As IRange, level As Integer, cache As PrecedentCache, excludeRange As RangeInfo) As IDictionary(Of String, IRange)

            Dim returnList As IDictionary(Of String, IRange) = New Dictionary(Of String, IRange)
            If Not range.Worksheet.ProtectContents Then
                ' Cache key: '=' plus the absolute external address, e.g.
                ' '=[Sales.xlsx]Data!$B$2'.
                Dim address As String = "=" & range.Address(RowAbsolute:=True,
                                                            ColumnAbsolute:=True,
                                                            ReferenceStyle:=XlReferenceStyle.xlA1,
                                                            [External]:=True)
                If cache.AddressCache.ContainsKey(address) Then
                    returnList = cache.AddressCache(address)
                Else


                    ' A block is traced cell by cell over its actual used part, at the same level,
                    ' with that part excluded from its own results.
                    If range.Cells.Count > 1 Then
                        Dim cellsToCheck As IRange
                        cellsToCheck = DirectCast(range, IExcelObject).Application.Intersect(IWorkSheet_ActualUsedRange.ActualUsedRange(range.Worksheet), range)
                        If cellsToCheck IsNot Nothing Then
                            Dim tempRange As New RangeInfo(cellsToCheck)
                            For Each cell In tempRange.Range.Cells
                                For Each p In FindAllPrecedents(cell, level, cache, tempRange)
                                    If Not returnList.ContainsKey(p.Key) Then
                                        returnList.Add(p.Key, p.Value)
                                    End If
                                Next
                            Next
                        End If
                    Else
                        Dim formula = IRange_FormulasString.FormulaString(range)
                        ' Results are cached per cell address together with its formula text.
                        If cache.FormulaCache.ContainsKey(address & formula) Then
                            returnList = cache.FormulaCache(address & formula)
                        Else
                            ' Constants and empty cells have no precedents and are not cached.
                            If Not String.IsNullOrEmpty(formula) AndAlso formula.StartsWith("=") Then
                                ' An address already in progress means the trace has come back to
                                ' a cell it is still inside, which is reported as circular. The
                                ' message drops everything up to ']', so '=[Sales.xlsx]Data!$B$2'
                                ' shows as 'Data!$B$2'.
                                If cache.InProgressCache.Add(address) = False Then
                                    Throw New InsightException(String.Format("Circular reference detected in cell {0}", address.Substring(address.IndexOf("]") + 1)))
                                End If
                                Using excelState As New ExcelStateManager(False)
                                    excelState.ChangeCalculationMode = False


                                    If level = 1 Then
                                        excelState.SetToManual()
                                    Else
                                        'We can only fiddle with state if calculation mode is manual, otherwise the calculations will redo.
                                        excelState.RestoreSelection = False
                                        excelState.SnapshotState()
                                    End If

                                    excelState.SwitchSheetsOnRestore = True

                                    Dim sourceSheet = range.Worksheet
                                    Dim sourceWorkbook = sourceSheet.Parent
                                    'Show arrows and and then remove arrows and address these ranges
                                    range.ShowPrecedents(False)
                                    ExcelStateManager.Sleep()

                                    Dim app As IApplication = DirectCast(range, IExcelObject).Application

                                    Dim endLoop As Boolean = False
                                    ' Arrows and their links are both numbered from 1, and
                                    ' NavigateArrow throws past the last one. A failure on link 1
                                    ' means the arrow itself does not exist, which ends the outer
                                    ' loop. A failure on a later link ends only this arrow.
                                    For arrowId As Integer = 1 To Int32.MaxValue
                                        For secondaryIndex As Integer = 1 To Int32.MaxValue
                                            Dim targetRange As IRange = Nothing
                                            Try
                                                targetRange = range.NavigateArrow(True, arrowId, secondaryIndex)

                                            Catch ex As Exception
                                                endLoop = (secondaryIndex = 1)
                                                Exit For
                                            End Try

                                            Dim sourceAddress As String = "=" & targetRange.Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1, [External]:=True)
                                            If sourceAddress.Equals(address, StringComparison.OrdinalIgnoreCase) Then
                                                'We're going circular.
                                                endLoop = (secondaryIndex = 1)
                                                Exit For
                                            ElseIf ExcelReferenceManager.ReferencesOtherWorkbook(sourceAddress, sourceWorkbook.Name, Nothing) Then
                                                'The precedent is another workbook.
                                                sourceWorkbook.Activate()
                                                endLoop = (secondaryIndex = 1)
                                                Exit For
                                            ElseIf targetRange IsNot Nothing Then
                                                Dim targetRangeInfo As New RangeInfo(targetRange, sourceAddress)
                                                ' A target inside the excluded range ends this
                                                ' arrow, and at link 1 it ends the whole walk.
                                                If Not excludeRange.Intersects(targetRange, sourceAddress) Then
                                                    Dim tempRange As IRange = targetRange.Cells
                                                    If Not returnList.ContainsKey(sourceAddress) Then
                                                        returnList.Add(sourceAddress, targetRange)
                                                    End If
                                                    If tempRange.Count = 1 Then
                                                        For Each precedent In
                                                            FindAllPrecedents(targetRange, level + 1, cache, targetRangeInfo)
                                                            If Not returnList.ContainsKey(precedent.Key) Then returnList.Add(
                                                                precedent.Key, precedent.Value)
                                                        Next
                                                    Else
                                                        Using targetWorkSheet As IWorksheet = targetRange.Worksheet 'worksheet is added to collection and disposed with explicitly
                                                            For Each cell As IRange In app.Intersect(tempRange, targetWorkSheet.UsedRange)
                                                                For Each precedent In
                                                                    FindAllPrecedents(cell, level + 1, cache,
                                                                                      targetRangeInfo)
                                                                    If Not returnList.ContainsKey(precedent.Key) Then returnList.Add(
                                                                        precedent.Key, precedent.Value)
                                                                Next
                                                            Next
                                                        End Using
                                                    End If
                                                Else
                                                    'The target is within our current area
                                                    endLoop = (secondaryIndex = 1)
                                                    Exit For
                                                End If
                                            End If
                                            ' Links beyond the first are walked only for targets
                                            ' on other sheets.
                                            If targetRange Is Nothing OrElse targetRange.Worksheet.Name = sourceSheet.Name Then
                                                Exit For
                                            End If
                                        Next
                                        If endLoop Then
                                            Exit For
                                        End If
                                    Next

                                    ' Arrows are hidden and state restored before the results are
                                    ' cached. The address leaves the in-progress set, so later
                                    ' paths reach it through the cache instead of failing as
                                    ' circular.
                                    range.ShowPrecedents(True)
                                    ExcelStateManager.Sleep()
                                    excelState.RestoreState()
                                    cache.InProgressCache.Remove(address)
                                    ' Stored under both the address and the formula text.
                                    cache.AddressCache(address) = returnList
                                    cache.FormulaCache(address & formula) = returnList
                                End Using
                            End If
                        End If
                    End If
                End If
            End If
            Return returnList

        End Function

        ''' <summary>
        ''' Tests if the dependentOnAddress is represented in at least one of the arrow tree links from this range.
        ''' </summary>
        ''' <param name="range">The range to test the dependency of.</param>
        ''' <param name="dependentOnAddress">External Address to assume and address for.</param>
        ''' <returns>True if the second range is represented in the arrow tree of the range</returns>
        ''' <remarks></remarks>
        Private Shared Function isRangeDependentOnRange(range As IRange, dependentOnAddress As String) As Boolean
            ' Walks the links of the first precedent arrow only, depth first. dependentOnAddress
            ' must use the same form built here, ='Sheet'!$A$1, with the sheet name not escaped.
            ' Each level shows its own arrows and hides them before returning.
            Dim returnValue As Boolean = False
            range.ShowPrecedents(False)

            For arrowId As Integer = 1 To Int32.MaxValue
                Dim targetRange As IRange = Nothing
                Try
                    targetRange = range.NavigateArrow(True, 1, arrowId)
                Catch ex As Exception
                    Exit For
                End Try

                If targetRange IsNot Nothing Then
                    Dim targetWorksheet = targetRange.Worksheet.Clone()
                    Dim targetRangeAddress = "='" & targetWorksheet.Name & "'!" &
                                             targetRange.Address(RowAbsolute:=True, ColumnAbsolute:=True,
                                                                 ReferenceStyle:=XlReferenceStyle.xlA1)
                    Dim sourceSheet = range.Worksheet
                    Dim rangeAddress = "='" & sourceSheet.Name & "'!" & range.Address(RowAbsolute:=True, ColumnAbsolute:=True,
                                                                            ReferenceStyle:=XlReferenceStyle.xlA1)
                    Using intersection = targetRange.Clone()
                        If targetRangeAddress = rangeAddress OrElse intersection.Count <> 1 Then
                            'The back allocation has already been added to the chain.
                            targetWorksheet.Dispose()
                            Exit For
                        ElseIf targetRangeAddress = dependentOnAddress Then
                            'We've found the first range that goes to the second range.
                            returnValue = True
                            targetWorksheet.Dispose()
                            Exit For
                        Else
                            'the next step goes to another unknown targetRange.
                            returnValue = isRangeDependentOnRange(targetRange, dependentOnAddress)
                            'if the next step goes to another unknown targetRange, then check that one, and so on.
                            If returnValue Then
                                targetWorksheet.Dispose()
                                Exit For
                            Else
                                targetWorksheet.Dispose()
                            End If


                        End If
                    End Using
                End If
            Next

            range.ShowPrecedents(True)
            Return returnValue
        End Function

        ''' <summary>
        ''' Good to find all Precedent ponder Values that are precedent to this value
        ''' </summary>
        ''' <param name="reference">The reverence to find the dependent user values on.</param>
        ''' <returns></returns>
        ''' <remarks>Algorithm depends on the existence of a Refresh Spinner UI that signals the end of a refresh cycle.</remarks>
        Friend Shared Function ForwardFindAllDependentUserValues(reference As IRange) As IList(Of IRange)
            Dim returnList As New List(Of IRange)

            Dim app As IApplication = reference.Application
            'With respect to invoking views you cannot work reliably with cleared or hidden arrows, 
            'so you cannot modify Excel through views while esolving arrows, 
            'i.e. when invoking views you cannot modify Excel or a recursive error will occur.
            'You can however delay the view until after the SnapshotState.RestoreState.
            'You could also just not restore selection but just clear all the arrows, invoke views, then restore arrows.
            Dim currentSelection As IRange = Nothing
            Dim activeSheet As IWorksheet
            Dim oldSelection = app.Selection
            If oldSelection IsNot Nothing AndAlso TypeOf oldSelection Is IRange Then
                currentSelection = DirectCast(oldSelection, IRange)
            End If
            Dim sourceSheet = reference.Worksheet
            Dim sourceAddress As String = "='" & sourceSheet.Name & "'!" & reference.Address(RowAbsolute:=True,
                                                                                             ColumnAbsolute:=True,
                                                                                             ReferenceStyle:=
                                                                                             XlReferenceStyle.xlA1)

            activeSheet = app.ActiveSheet
            Dim targetSheets As IWorksheets = reference.Worksheet.Parent.Worksheets

            ' Every user value name on every sheet gets a full arrow walk, so the cost grows with
            ' the number of user values.
            For i As Integer = 0 To targetSheets.Count - 1
                Using tempsheet = targetSheets(i).Clone
                    Dim displayNames = NameManager.GetUserValueNames(tempsheet, True)
                    For Each dispName As IName In displayNames
                        Dim targetRange As IRange = dispName.RefersToRange
                        If targetRange IsNot Nothing Then
                            targetRange.ShowPrecedents(False)
                            If isRangeDependentOnRange(targetRange, sourceAddress) Then
                                returnList.Add(targetRange)
                            End If
                        End If
                    Next
                End Using
            Next

            ' Reselects the sheet that was active and the earlier selection once the walk is done.
            If currentSelection IsNot Nothing Then
                activeSheet.Select(Replace:=True)
                currentSelection.Select()
            End If
            Return returnList
        End Function
#End Region

        ''' <summary>
        ''' Generates a DataTable from the provided range.
        ''' </summary>
        ''' <param name="range">Range to convert</param>
        ''' <param name="hasHeaders">Indicates whether to add a header row.</param>
        ''' <param name="horizontal">Converts the table based with columns on the top row instead of the default left colum.</param>
        ''' <param name="setDataTypes"></param>
        ''' <returns></returns>
        Public Shared Function CreateDataTableFromRange(range As IRange, hasHeaders As Boolean, horizontal As Boolean, Optional setDataTypes As Boolean = True) As Data.DataTable
            Dim result As New Data.DataTable

            If hasHeaders Then
                ' Horizontal tables take their headers down the first column, one DataTable column
                ' per row.
                If horizontal Then
                    For i As Integer = range.RowFirst To range.RowLast
                        Dim columnName = CStr(range.Worksheet.Range(i, range.ColumnFirst).Value(XlRangeValueDataType.xlRangeValueDefault))
                        ' A repeated header gets a default column name instead of failing on the
                        ' duplicate.
                        If result.Columns.Contains(columnName) Then
                            result.Columns.Add()
                        Else
                            result.Columns.Add(New DataColumn(columnName))
                        End If
                    Next

                Else
                    For i As Integer = range.ColumnFirst To range.ColumnLast
                        Dim columnName = CStr(range.Worksheet.Range(range.RowFirst, i).Value(XlRangeValueDataType.xlRangeValueDefault))
                        If result.Columns.Contains(columnName) Then
                            result.Columns.Add()
                        Else
                            result.Columns.Add(New DataColumn(columnName))
                        End If
                    Next

                End If
            Else
                If horizontal Then
                    For i As Integer = range.RowFirst To range.RowLast
                        result.Columns.Add()
                    Next
                Else
                    For i As Integer = range.ColumnFirst To range.ColumnLast
                        result.Columns.Add()
                    Next
                End If
            End If

            If setDataTypes Then
                Dim skip As Boolean = hasHeaders
                For i = 0 To result.Columns.Count - 1
                    Dim types As New List(Of Type)
                    skip = hasHeaders
                    For Each area In range.Areas
                        ' The header is skipped only in the first area. Later areas contribute all
                        ' their values.
                        types.AddRange(If(horizontal, area.Rows(i + 1), area.Columns(i + 1)).ToArrayValues.ToEnumerable(Of Object).Skip(If(skip, 1, 0)) _
                                           .Where(Function(o) o IsNot Nothing) _
                                           .Select(Function(o) o.GetType))
                        skip = False
                    Next
                    ' A type is set only when every non-Nothing value in the column has the same
                    ' type, e.g. all Double. Mixed or empty columns keep the default String type.
                    If types.Distinct.Count = 1 Then
                        result.Columns(i).DataType = types.First
                    End If
                Next
            End If

            Return result

        End Function

        Public Shared Sub FillDataTableFromRange(target As Data.DataTable, range As IRange, showColumnHeaders As Boolean, horizontal As Boolean)
            FillDataTableFromRange(target, range, showColumnHeaders, horizontal, Nothing)

        End Sub

        ''' <summary>
        ''' Appends a datatable into a dataobject.
        ''' </summary>
        ''' <param name="target">The datatable to append to.</param>
        ''' <param name="range">The range in which the datatable is presented.</param>
        ''' <param name="showColumnHeaders"></param>
        ''' <param name="horizontal"></param>
        ''' <remarks>The append mode is be used typically to push changes back into a data object.</remarks>
        Friend Shared Sub FillDataTableFromRange(target As Data.DataTable, range As IRange, showColumnHeaders As Boolean, horizontal As Boolean, ByRef nonListItemRowIndexes As ICollection(Of Int32))
            If range Is Nothing Then Throw New ArgumentNullException("range")
            If target Is Nothing Then Throw New ArgumentNullException("target")

            Dim addHeaders As Boolean = showColumnHeaders
            Dim areaCount As Integer = 0
            For Each area In range.Areas

                ' Headers are skipped only in the first area. Later areas are appended in full.
                AddRangeValuesToDataTable(target, area, addHeaders, horizontal, nonListItemRowIndexes)

                addHeaders = False
                areaCount += 1
            Next

            ' The row check applies only to a single area. Rows must equal the range height (the
            ' width when horizontal), minus one for a header row.
            If areaCount = 1 Then
                If target.Rows.Count <> (If(horizontal, range.ColumnCount, range.RowCount) - If(showColumnHeaders, 1, 0)) Then
                    Throw New InsightException("GetDataTableFromRange failed to Get DataTable from range.")
                End If
            End If

        End Sub

        Public Shared Sub AddRangeValuesToDataTable(result As Data.DataTable, range As IRange, skipFirstRow As Boolean, horizontal As Boolean, Optional ByRef nonListItemRowIndexes As ICollection(Of Int32) = Nothing)
            ' values and formulas are indexed (row, column). For horizontal data they are
            ' transposed, so each worksheet column becomes a row.
            Dim values As Object(,) = range.ToArrayValues ' ByColumn
            Dim formulas As Object(,) = range.ToArrayFormulas ' ByColumn
            If horizontal Then
                'This transpose process rapidly slows down to the point of being unusable with large columns.
                values = values.Transpose
                formulas = formulas.Transpose
            End If

            Dim skipValue = 0
            If skipFirstRow Then skipValue += 1
            ' result must not have more columns than the range is wide (high when horizontal),
            ' since values(j, i) is read for every column.
            For j As Integer = skipValue To If(horizontal, range.ColumnCount, range.RowCount) - 1
                Dim row As DataRow = result.NewRow
                For i As Integer = 0 To result.Columns.Count - 1
                    Dim value = values(j, i)
                    ' When nonListItemRowIndexes is supplied, a cell whose formula has no LI( call
                    ' is blanked if empty. Otherwise its row is recorded and the value kept. The
                    ' type checks below are then skipped for that cell.
                    If formulas IsNot Nothing AndAlso nonListItemRowIndexes IsNot Nothing AndAlso Not RangeHelpers.IsFormulaListItem(formulas(j, i).ToString) Then
                        If String.IsNullOrWhiteSpace(Convert.ToString(value)) Then
                            value = DBNull.Value
                        ElseIf Not nonListItemRowIndexes.Contains(j) Then
                            ' Recorded indexes are positions in the range, counting the header row
                            ' when there is one. They are not DataTable row indexes.
                            nonListItemRowIndexes.Add(j)
                        End If

                    ElseIf Type_IsNumeric.IsNumericType(result.Columns(i).DataType) AndAlso Not IsNumeric(value) Then
                        ' Non-numeric values in numeric columns, and unparsable text in date
                        ' columns, become DBNull instead of failing the assignment.
                        value = DBNull.Value
                    ElseIf result.Columns(i).DataType Is GetType(Date) Then
                        Dim stringDate As String = Convert.ToString(value)
                        Dim dateParseResult As Date
                        If Not Date.TryParse(stringDate, dateParseResult) Then
                            value = DBNull.Value
                        End If
                    End If
                    row(i) = value
                Next
                result.Rows.Add(row)
            Next

        End Sub

        ''' <summary>
        ''' Merges a range with a datatable to determine the indexes that need to be added or deleted.
        ''' As well as the actions taken to update the datatable.
        ''' </summary>
        ''' <param name="range">The target range of the merge.</param>
        ''' <param name="dataTable">The datatable that will be merged.</param>
        ''' <param name="sortColumnIndexes"></param>
        ''' <param name="sortOrder"></param>
        ''' <param name="newRowIndexes">The indexes in the merged datatable that are newly inserted rows.</param>
        ''' <param name="deletedRowIndexes">The indexes in the original datatable that are not present in the new datatable.</param>
        ''' <param name="emptyRowIndexes">The indexes in the merged datatable that newly added rows are empty.</param>
        ''' <returns>Returns a merged table.</returns>
        ''' <remarks>dataTable does not include column headers, range may though as this method detects those itself.</remarks>
        Friend Shared Function MergeRangeWithDataTable(range As IRange, region As IRange, dataTable As Data.DataTable,
                                                       objectType As XDIFObjectType,
                                                       sortColumnIndexes As ICollection(Of Int32), sortOrder As String,
                                                       showColumnHeaders As Boolean,
                                                       columnHeaders As IEnumerable(Of String),
                                                       newRowIndexes As SortedSet(Of Int32),
                                                       deletedRowIndexes As SortedSet(Of Int32), emptyRowIndexes As SortedSet(Of Int32),
                                                       hadHeaders As Boolean, rangeDataColumnCount As Int32) As Data.DataTable

            ' tmp is built with untyped columns and then given dataTable's types, so dataTable's
            ' column count must not exceed tmp's.
            Dim tmp As Data.DataTable = CreateDataTableFromRange(range, hadHeaders, IsLaidOutAcross(objectType), setDataTypes:=False)

            'Make the columns in the merged table match the format of the underlying columnds.
            For i As Int32 = 0 To dataTable.Columns.Count - 1
                tmp.Columns(i).DataType = dataTable.Columns(i).DataType
            Next i

            Dim nonListItemRowIndexes As ICollection(Of System.Int32) = New List(Of System.Int32)
            'Only non-list item rows
            If rangeDataColumnCount = dataTable.Columns.Count Then
                ' Non-list-item rows are tracked only when the range has as many data columns as
                ' dataTable.
                FillDataTableFromRange(tmp, range, hadHeaders OrElse showColumnHeaders, IsLaidOutAcross(objectType), nonListItemRowIndexes)
            Else
                'If we have invalid data it will modify the data column count
                FillDataTableFromRange(tmp, range, hadHeaders OrElse showColumnHeaders, IsLaidOutAcross(objectType))
            End If
            ' The range is read in the new layout, as the indexes the merge gives are used: a
            ' header row that goes away is read as an empty row (which the merge deletes), and a
            ' new header row takes the place of the first old row (which the merge inserts again).
            If hadHeaders AndAlso Not showColumnHeaders Then tmp.Rows.InsertAt(tmp.NewRow(), 0)

            'Remove column names, they could be different and anyway the way merge works this would mess things up.
            tmp.Columns.Cast(Of DataColumn).ForEach(Sub(dc As DataColumn) dc.ColumnName = System.Guid.NewGuid.ToString)

            If columnHeaders IsNot Nothing Then
                For i = 0 To tmp.Columns.Count - 1
                    ' columnHeaders must have an entry for every column; a column whose select
                    ' item has no alias takes the name the query gave it.
                    tmp.Columns(i).ColumnName = If(columnHeaders(i), If(i < dataTable.Columns.Count, dataTable.Columns(i).ColumnName, tmp.Columns(i).ColumnName))
                Next i
            End If

            Dim iTmp As Data.DataTable = tmp.Copy

            'Load and merge data in table. Data types in list columns will not matter, values will be converted.

            Dim destinationIndexes As ICollection(Of Integer) = If(sortColumnIndexes.Any, sortColumnIndexes, New Integer(0) {})

            ' With no sort columns, New Integer(0) {} is a one-element array holding 0, so the
            ' first column becomes the merge key.
            Dim mergeResult = iTmp.MergeWith(dataTable, destinationIndexes, rangeDataColumnCount, nonListItemRowIndexes)

            deletedRowIndexes.AddRange(mergeResult.DeletedIndexes)
            newRowIndexes.AddRange(mergeResult.InsertedIndexes)

            ' Overlap checks run only for tables spread over several areas, and only when rows are
            ' added or removed. Declining the warning returns Nothing and skips the empty-row
            ' step.
            If (deletedRowIndexes.Any OrElse newRowIndexes.Any) AndAlso IsLaidOutDown(objectType) AndAlso region.Areas.Count > 1 Then
                'Check for overlaps
                If Not ValidateIndexes(region, tmp, deletedRowIndexes, newRowIndexes) Then
                    iTmp = Nothing
                End If

            End If

            'no empty rows if iTmp is nothing, None if overlap detection kicks in.
            If iTmp IsNot Nothing Then

                'When there is no match, it is assumed that the change caused the row to be removed or appear.
                emptyRowIndexes.AddRange(iTmp.Rows.Cast(Of Object).Where(Function(item) DirectCast(item, DataRow).ItemArray.All(Function(value) TypeOf value Is DBNull)).Select(
                        Function(item) iTmp.Rows.IndexOf(DirectCast(item, DataRow))))
                ' Empty rows are those with DBNull in every column, less the rows the merge
                ' inserted or replaced.
                emptyRowIndexes.ExceptWith(mergeResult.InsertedIndexes)
                emptyRowIndexes.ExceptWith(mergeResult.ReplacedIndexes)

            End If

            ' Non-list-item rows are added even when Nothing is returned.
            emptyRowIndexes.AddRange(nonListItemRowIndexes)

            Return iTmp
        End Function

        Private Shared Function ValidateIndexes(region As IRange, dataTable As Data.DataTable, deletedRowIndexes As SortedSet(Of Int32), newRowIndexes As SortedSet(Of Int32)) As Boolean

            Dim destinationRangeNames = DestinationRangeHelpers.GetDestinationRangeNames(region)
            ' With fewer than two destination names, the check is for content beside the region.
            ' With two or more, the user is warned that the named objects overlap.
            If Not IEnumerable_HasAtLeast.HasAtLeast(destinationRangeNames, 2) Then

                Dim rowIndexes As New Dictionary(Of Int32, Int32)

                ' Deleted rows weigh 0 and inserted rows 1. An index that is both deleted and
                ' inserted keeps 0.
                For Each index In deletedRowIndexes
                    rowIndexes.Add(index, 0)
                Next
                For Each index In newRowIndexes

                    If Not rowIndexes.ContainsKey(index) Then
                        rowIndexes.Add(index, 1)
                    End If
                Next

                'If there is a change in the table's row size and the sheet has an adjacent range 
                'then tables links are going to get broken. So best to allow the user to override these.
                Dim lastColumnIndex = region.ColumnLast

                Dim adjustment As Integer = 0
                For Each index In rowIndexes.Keys
                    ' The running total is the growth allowance passed to GetRow for this index.
                    adjustment += rowIndexes(index)

                    If index < dataTable.Rows.Count Then
                        Dim row = GetRow(region, index, adjustment)
                        ' A row ending before the region's last column means something sits beside
                        ' it. The first such row holding data prompts the user once, and that
                        ' answer is returned.
                        If row.ColumnLast < lastColumnIndex Then
                            If Not dataTable.Rows(index).ItemArray.All(Function(v) DBNull.Value.Equals(v)) Then
                                If MessageBox.Show("Adajcent lists are in the way, updating may not work correctly, continue?",
                                               AppSettingshelpers.ProductName,
                                               MessageBoxButtons.OKCancel,
                                               MessageBoxIcon.Warning) = DialogResult.OK Then
                                    Return True

                                Else
                                    Return False
                                End If
                            End If
                        End If
                    End If

                Next

                Return True
            Else

                Dim manager As New NameManager(destinationRangeNames(0))
                Dim message As String = "The " & XDIFObjectBase_GetTypeDescription.GetTypeDescription(DirectCast(manager.GetSourceObject(), IXDIFObjectBase), True) & " "
                ' Names are joined with commas, with 'and' before the last, e.g. 'A', 'B' and 'C'.
                For i As Integer = 0 To destinationRangeNames.Count - 1
                    manager = New NameManager(destinationRangeNames(i))
                    message = message & "'" & manager.GetUserDefinedName() & "'"
                    If i < destinationRangeNames.Count - 1 Then
                        If i = destinationRangeNames.Count - 2 Then
                            message &= " and "
                        Else
                            message &= ", "
                        End If
                    End If
                Next
                message &= " overlap, updating may not work correctly, continue?"

                If MessageBox.Show(message,
                                   AppSettingshelpers.ProductName,
                                   MessageBoxButtons.OKCancel,
                                   MessageBoxIcon.Warning) = DialogResult.OK Then
                    Return True

                Else
                    Return False
                End If

            End If
        End Function

        Friend Shared Function UpdateRangeWithDataTable(range As IRange, region As IRange, dataTable As Data.DataTable,
                                                        objectType As XDIFObjectType,
                                                        showColumnHeaders As Boolean,
                                                        updateGroups As Boolean,
                                                        newRowIndexes As IEnumerable(Of Int32),
                                                        deletedRowIndexes As IEnumerable(Of Int32),
                                                        emptyRowIndexes As IEnumerable(Of Int32)) As Boolean
            Dim deleteRows As SortedSet(Of Int32)

            ' Deletions run before insertions.
            If deletedRowIndexes.Any Then
                deleteRows = New SortedSet(Of Int32)
                For Each d In deletedRowIndexes
                    ' Adds 1 to turn a 0-based data index into a 1-based region row, plus 1 more
                    ' for a header row: index 0 with headers becomes row 2.
                    deleteRows.Add(d + If(showColumnHeaders, 2, 1))
                Next
                ' Tables shift rows up. Lists, laid out across columns, shift left.
                Dim tempDeleteRange = GetDeleteRanges(region,
                                     If(IsLaidOutDown(objectType), XlDeleteShiftDirection.xlShiftUp,
                                        XlDeleteShiftDirection.xlShiftToLeft),
                                     deleteRows)


                DeleteRanges(region, range, If(IsLaidOutDown(objectType), XlDeleteShiftDirection.xlShiftUp, XlDeleteShiftDirection.xlShiftToLeft), tempDeleteRange, updateGroups)


            End If

            If newRowIndexes.Any Then
                'Insert...
                Dim destinationFromAddress = New SortedSet(Of Int32)
                For Each d In newRowIndexes
                    destinationFromAddress.Add(d + If(showColumnHeaders, 2, 1))
                Next
                Dim insertRanges = GetInsertRanges(region,
                                                   If(IsLaidOutDown(objectType), XlInsertShiftDirection.xlShiftDown,
                                                      XlInsertShiftDirection.xlShiftToRight),
                                                   destinationFromAddress, updateGroups)

                RangeHelpers.InsertRanges(region,
                             If(IsLaidOutDown(objectType), XlInsertShiftDirection.xlShiftDown, XlInsertShiftDirection.xlShiftToRight),
                             insertRanges, updateGroups)

                'Get target and source for AutoFill to avoid listobject validation bugs.
                Dim autoFillDestinationRanges = GetAutoFillDestinations(region, objectType, destinationFromAddress, range)

                Dim autoFillSourceRanges = GetAutoFillSources(region, objectType, emptyRowIndexes, autoFillDestinationRanges)

                ' While a workbook refresh is running outside automation, autofill is deferred
                ' until after the refresh. Cloned ranges are captured for the deferred action.
                If RefreshTracker.IsWorkbookRefreshing And Not AutomationTracker.IsAutomating Then
                    autoFillDestinationRanges = autoFillDestinationRanges.Select(Function(r) r.Clone).ToList
                    autoFillSourceRanges = autoFillSourceRanges.Select(Function(r) r.Clone).ToList
                    RefreshHelpers.PostRefreshActions.Add(Sub() AutoFillRanges(autoFillSourceRanges, autoFillDestinationRanges))
                Else
                    'Don't use the List/Row Autofill macro as it causes formula rewrite changes to collections.
                    AutoFillRanges(autoFillSourceRanges, autoFillDestinationRanges)
                End If

            End If

            ' emptyRowIndexes become the rows left alone, which only the vertical path, used for
            ' tables, honours.
            Return InsertDataTableIntoRange(range, dataTable, showColumnHeaders, IsLaidOutAcross(objectType), emptyRowIndexes)


        End Function

        ''' <summary>A list, or a list laid out across (a header column list): its records run across the sheet.</summary>
        Private Shared Function IsLaidOutAcross(objectType As XDIFObjectType) As Boolean
            Return objectType = XDIFObjectType.List OrElse objectType = XDIFObjectType.HeaderColumnList
        End Function

        ''' <summary>A table, or a list laid out down (a header row list): its records run down the sheet.</summary>
        Private Shared Function IsLaidOutDown(objectType As XDIFObjectType) As Boolean
            Return objectType = XDIFObjectType.Table OrElse objectType = XDIFObjectType.HeaderRowList
        End Function

        ''' <summary>
        ''' Destinations are the inserted lines in the parts of region outside excludeRange: above
        ''' and below it for lists, left and right of it for tables.
        ''' </summary>
        Friend Shared Function GetAutoFillDestinations(region As IRange, objectType As XDIFObjectType, insertIndexes As IEnumerable(Of Integer), excludeRange As IRange) As IList(Of IRange)
            Dim autoFillRanges As New List(Of IRange)

            If IsLaidOutAcross(objectType) Then
                If excludeRange.RowFirst > region.RowFirst Then
                    Dim topRange = region.Worksheet.Range(region.RowFirst, excludeRange.RowFirst - 1, region.ColumnFirst, region.ColumnLast)
                    autoFillRanges.AddRange(GetColumns(topRange, insertIndexes, True))

                End If

                If excludeRange.RowLast < region.RowLast Then
                    Dim bottomRange = region.Worksheet.Range(excludeRange.RowLast + 1, region.RowLast, region.ColumnFirst, region.ColumnLast)
                    autoFillRanges.AddRange(GetColumns(bottomRange, insertIndexes, True))
                End If
            Else
                If excludeRange.ColumnFirst > region.ColumnFirst Then
                    Dim leftRange = region.Worksheet.Range(region.RowFirst, region.RowLast, region.ColumnFirst, excludeRange.ColumnFirst - 1)
                    autoFillRanges.AddRange(GetRows(leftRange, insertIndexes, True))
                End If

                If excludeRange.ColumnLast < region.ColumnLast Then
                    Dim rightRange = region.Worksheet.Range(region.RowFirst, region.RowLast, excludeRange.ColumnLast + 1, region.ColumnLast)
                    autoFillRanges.AddRange(GetRows(rightRange, insertIndexes, True))
                End If
            End If

            'remove the autoFillRanges that overlap with the region.
            If IsLaidOutAcross(objectType) Then
                ' A destination touching the region's first or last column is moved one column
                ' inward. Offset moves the range; it does not shorten it.
                For i As Int32 = 0 To autoFillRanges.Count - 1
                    If autoFillRanges(i).ColumnFirst = region.ColumnFirst Then
                        autoFillRanges(i) = autoFillRanges(i).Offset(0, 1)
                    End If
                    If autoFillRanges(i).ColumnLast = region.ColumnLast Then
                        autoFillRanges(i) = autoFillRanges(i).Offset(0, -1)
                    End If
                Next

            Else
                For i As Int32 = 0 To autoFillRanges.Count - 1
                    If autoFillRanges(i).RowFirst = region.RowFirst Then
                        autoFillRanges(i) = autoFillRanges(i).Offset(1, 0)
                    End If
                    If autoFillRanges(i).RowLast = region.RowLast Then
                        autoFillRanges(i) = autoFillRanges(i).Offset(-1, 0)
                    End If
                Next

            End If

            Return autoFillRanges

        End Function

        ''' <summary>
        ''' Each source is the single line next to its destination. It is the line after when the
        ''' destination starts at the region's first row or column, otherwise the line before, so
        ''' destination rows 5 to 7 take row 4.
        ''' </summary>
        Friend Shared Function GetAutoFillSources(region As IRange, objectType As XDIFObjectType, emptyRowIndexes As IEnumerable(Of Integer), destinationRanges As IList(Of IRange)) As IList(Of IRange)
            Dim autoFillRanges As New List(Of IRange)

            'If we're inserting into empty rows it can (and has on occasion done) job from X rows up (from the first filled with a formula row).
            'So best to fill from the most appropriate row.
            If IsLaidOutAcross(objectType) Then
                Dim startColumn = region.ColumnFirst
                For Each range As IRange In destinationRanges
                    If range.ColumnFirst = startColumn OrElse emptyRowIndexes.Contains(range.ColumnFirst - startColumn) Then
                        autoFillRanges.Add(range.Offset(0, 1).Columns(1))
                    Else
                        autoFillRanges.Add(range.Offset(0, -1).Columns(1))
                    End If
                Next
            Else
                Dim startRow As Int32 = region.RowFirst
                For Each range As IRange In destinationRanges
                    If range.RowFirst = startRow OrElse emptyRowIndexes.Contains(range.RowFirst - startRow) Then
                        autoFillRanges.Add(range.Offset(1, 0).Rows(1))
                    Else
                        autoFillRanges.Add(range.Offset(-1, 0).Rows(1))
                    End If
                Next

            End If

            Return autoFillRanges

        End Function

        Friend Shared Sub AutoFillRanges(sourceRanges As IList(Of IRange), destinationRanges As IList(Of IRange))
            If sourceRanges Is Nothing Then Throw New ArgumentNullException("sourceRanges")
            If destinationRanges Is Nothing Then Throw New ArgumentNullException("destinationRanges")
            ' Sources and destinations are paired by position.
            If sourceRanges.Count <> destinationRanges.Count Then Throw New ArgumentException("The lists of ranges must be the same size")

            For i As Integer = 0 To sourceRanges.Count - 1
                'Macro thrown in as autofill does some wierd and wonderful things to formulas on lists.
                destinationRanges(i).AutoFillFormulas(sourceRanges(i))
            Next

        End Sub

        Private Shared Function InsertDataTableHeadersIntoRange(range As IRange, datatable As Data.DataTable, horizontal As Boolean) As Boolean
            ' equal stays Nothing until the first write. It is True while every write succeeds and
            ' False once any fails. With no columns it stays Nothing, and False is returned.
            Dim equal As Boolean? = Nothing
            If horizontal Then
                For i As Integer = range.Row To range.Row + datatable.Columns.Count - 1
                    If Not (range.Worksheet.Range(i, range.Column).TrySetValueX(datatable.Columns(i - range.Row).ColumnName)) Then equal = False
                    If equal Is Nothing Then equal = True
                Next
            Else
                For i As Integer = range.Column + 0 To range.Column + datatable.Columns.Count - 1
                    If Not (range.Worksheet.Range(range.Row, i).TrySetValueX(datatable.Columns(i - range.Column).ColumnName)) Then equal = False
                    If equal Is Nothing Then equal = True
                Next
            End If
            Return (equal IsNot Nothing AndAlso equal.Value)
        End Function

        ''' <summary>
        ''' Writes the contents of the passed in DataTable to the Excel field.
        ''' </summary>
        ''' <param name="range">The target range</param>
        ''' <param name="dataTable">THe datatable with the values.</param>
        ''' <param name="showColumnHeaders">Determines whether to insert the headers.</param>
        ''' <param name="horizontal">Id true inserts the rows as columns, if false a column is treated as a list.</param>
        ''' <param name="ignoreRows">If the column is a list provide thee index of the rows</param>
        ''' <remarks></remarks>
        Friend Shared Function InsertDataTableIntoRange(range As IRange, dataTable As Data.DataTable, showColumnHeaders As Boolean,
                                                        horizontal As Boolean, Optional ignoreRows As IEnumerable(Of Int32) = Nothing) As Boolean


            ' Calculation is manual during the writes and is restored in Finally, even when a
            ' write throws.
            Dim stateSnap As New ExcelStateManager(range.Application)

            Dim rowOffset As Integer = 0
            Dim colOffset As Integer = 0

            If showColumnHeaders Then
                ' The header takes the first column for horizontal data and the first row
                ' otherwise.
                If horizontal Then colOffset = 1 Else rowOffset = 1
            End If

            stateSnap.SetToManual()

            Dim equal As Boolean? = Nothing 'default is nothing
            Try
                If showColumnHeaders Then
                    If InsertDataTableHeadersIntoRange(range, dataTable, horizontal) Then equal = True
                End If


                Dim values = dataTable.To2DArray
                If horizontal Then

                    values = values.Transpose


                    ' The horizontal path writes cell by cell and does not use ignoreRows.
                    For columnIndex As Integer = range.Column + colOffset To range.Column + values.GetLength(1) + colOffset - 1

                        'only set the values of the added rows.
                        Dim sourceColumnIndex = columnIndex - range.Column - colOffset

                        For rowIndex As Integer = range.Row + rowOffset To range.Row + values.GetLength(0) + rowOffset - 1
                            Dim sourceRowIndex = rowIndex - range.Row - rowOffset
                            If Not (range.Worksheet.Range(rowIndex, columnIndex).TrySetListItemFormula(values(sourceRowIndex, sourceColumnIndex), rowIndex, columnIndex)) Then equal = False
                            If equal Is Nothing Then equal = True
                        Next

                    Next


                Else

                    For columnIndex As Integer = range.Column + colOffset To range.Column + values.GetLength(1) + colOffset - 1
                        Dim sourceColumnIndex = columnIndex - range.Column - colOffset
                        Dim fromRowIndex As Integer = range.Row + rowOffset
                        ' toRowIndex is one past the last data row. That extra pass only flushes
                        ' the pending run.
                        Dim toRowIndex As Integer = range.Row + values.GetLength(0) + rowOffset

                        For rowIndex As Integer = fromRowIndex To toRowIndex
                            'only set the values of the added rows.

                            Dim sourceRowIndex = rowIndex - range.Row - rowOffset

                            ' Rows up to an ignored row, or up to the end marker, are written in
                            ' one call. The ignored row is then rewritten on its own only if it
                            ' already holds a list item formula, so other content there stays.
                            ' With a header at row 1, five data rows and source row 2 ignored:
                            ' rows 2 to 3 are written when row 4 is reached, row 4 only if it is a
                            ' list item, and rows 5 to 6 when row 7 is reached.
                            If ignoreRows IsNot Nothing AndAlso ignoreRows.Any(Function(item) item = sourceRowIndex) OrElse rowIndex = toRowIndex Then 'Just assign the bottom value so that an autofill isn't require and the additions aren't listed as being too small.

                                If rowIndex > fromRowIndex Then 'We've found out a row or value that is different, so lets catch up

                                    Dim targetRange = range.Worksheet.Range(fromRowIndex, Math.Max(rowIndex - 1, fromRowIndex), columnIndex, columnIndex)

                                    Dim targetValues As New List(Of Object)
                                    For index As Integer = fromRowIndex - range.Row - rowOffset To sourceRowIndex - 1
                                        'Assign all the values upto but not including this index.
                                        targetValues.Add(values(index, sourceColumnIndex))
                                    Next

                                    'Now the data table should be lined up with the worksheet.
                                    If Not targetRange.TrySetListItemFormula(targetValues, sourceColumnIndex) Then equal = False
                                    If equal Is Nothing Then equal = True
                                End If 'else, the two subsequent rows match already.

                                Dim currentRange = range.Worksheet.Range(rowIndex, columnIndex)
                                If rowIndex < toRowIndex AndAlso IsFormulaListItem(currentRange.FormulaString()) Then
                                    ' Single-row writes do not affect the return value.
                                    currentRange.TrySetListItemFormula(New Object() {values(sourceRowIndex, sourceColumnIndex)}, sourceColumnIndex)

                                End If

                                fromRowIndex = rowIndex + 1
                            End If
                        Next
                    Next

                End If
            Finally
                stateSnap.RestoreFromManual()
            End Try

            ' True only when at least one counted write was made and all of them succeeded.
            Return (equal IsNot Nothing AndAlso equal.Value)
        End Function

        Friend Shared Function GetColumnsAsRange(range As IRange, indexes As IEnumerable(Of Int32)) As IRange
            ' Returns Nothing when indexes is empty.
            Dim retValue As IRange = Nothing
            For Each index In indexes
                If retValue Is Nothing Then
                    retValue = range.Columns(index)
                Else
                    retValue = DirectCast(range, IExcelObject).Application.Union(retValue, range.Columns(index))
                End If
            Next
            Return retValue
        End Function

        Friend Shared Function GetRowsAsRange(range As IRange, indexes As IEnumerable(Of Int32)) As IRange
            Dim retValue As IRange = Nothing
            For Each index In indexes
                If retValue Is Nothing Then
                    retValue = range.Rows(index)
                Else
                    retValue = DirectCast(range, IExcelObject).Application.Union(retValue, range.Rows(index))
                End If
            Next
            Return retValue
        End Function

        ''' <summary>
        ''' For insertion, consecutive indexes are unioned into one block. Each later block is moved
        ''' back by the width of the blocks before it, times previousColumnMultiplier, so indexes 2,
        ''' 3 and 6 give columns 2 to 3 and column 4. Without insertion, each index is its own
        ''' column.
        ''' </summary>
        Friend Shared Function GetColumns(range As IRange, indexes As IEnumerable(Of Int32), forInsertion As Boolean, Optional previousColumnMultiplier As Integer = 1) As IList(Of IRange)
            Dim retValue As New List(Of IRange)
            Dim prevIdx As Int32 = -1
            Dim previousColumnAdjustment As Integer = 0
            For Each index In indexes
                If forInsertion Then
                    If index = prevIdx + 1 Then
                        retValue(retValue.Count - 1) = DirectCast(range, IExcelObject).Application.Union(retValue(retValue.Count - 1), range.Columns(index - previousColumnAdjustment))
                    Else
                        If retValue.Any Then

                            previousColumnAdjustment += retValue.Last.ColumnCount
                        End If
                        retValue.Add(range.Columns(index - previousColumnAdjustment * previousColumnMultiplier))
                    End If

                Else
                    retValue.Add(range.Columns(index))
                End If
                prevIdx = index
            Next
            Return retValue
        End Function

        ''' <summary>
        ''' With several areas, an index within the row count plus growthAllowance is taken from the
        ''' contiguous span. Beyond that, each area's row count is subtracted until the index falls
        ''' inside an area, and the last area is used if none matches.
        ''' </summary>
        Private Shared Function GetRow(range As IRange, index As Integer, growthAllowance As Integer) As IRange
            Dim retValue As IRange
            Dim areas = range.Areas
            If areas.Count <= 1 Then
                retValue = range.Rows(index)
            Else
                If index <= range.RowCount + growthAllowance Then
                    retValue = range.Contiguous.Rows(index)
                Else
                    Dim lastArea As IRange = Nothing
                    For Each area In areas
                        lastArea = area
                        If index < area.RowCount + growthAllowance Then
                            'Found the point where the list overlaps or is closes
                            Exit For
                        Else
                            index = index - area.RowCount
                        End If
                    Next
                    retValue = lastArea.Rows(index)
                End If

            End If

            Return retValue
        End Function

        ''' <summary>
        ''' Gets the rows specified in the <paramref name="indexes"/> collection as a collection of ranges.
        ''' </summary>
        ''' <param name="range">The range to return sub-ranges from.</param>
        ''' <param name="indexes">The indexes of the sub-range to return.</param>
        ''' <param name="merge"></param>
        ''' <param name="previousRowMultiplier"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetRows(range As IRange, indexes As IEnumerable(Of Int32), merge As Boolean, Optional previousRowMultiplier As Integer = 0) As IList(Of IRange)
            ' merge unions consecutive indexes whose rows end in the same column.
            ' previousRowMultiplier scales how far later blocks move. 0, used for deletion, leaves
            ' indexes unchanged. -1, used for insertion, subtracts the heights of earlier blocks,
            ' so 2, 3 and 6 give rows 2 to 3 and row 4.
            Dim retValue As New List(Of IRange)
            ' An index of 0 would count as consecutive to the starting -1 and read Last from an
            ' empty list, so indexes must be 1 or more. Callers in this class add 1 or 2 before
            ' passing them.
            Dim prevIdx As Int32 = -1
            Dim previousRowAdjustment As Integer = 0
            Dim merged As Boolean
            For Each index In indexes
                merged = False
                'If indexes are sequential and ranges are contiguous then we can just merge on range out of them
                If merge And index = prevIdx + 1 Then

                    Dim nextRange As IRange = range.Rows(index + previousRowAdjustment * previousRowMultiplier)
                    If retValue.Last.ColumnLast = nextRange.ColumnLast Then
                        retValue(retValue.Count - 1) = DirectCast(range, IExcelObject).Application.Union(retValue.Last, nextRange)
                        merged = True
                    End If

                End If
                If Not merged Then
                    If retValue.Any Then
                        previousRowAdjustment += retValue.Last.RowCount
                    End If
                    retValue.Add(GetRow(range, index + previousRowAdjustment * previousRowMultiplier, 1))
                End If
                prevIdx = index
            Next
            Return retValue
        End Function

        Friend Shared Function GetInsertRanges(range As IRange, direction As XlInsertShiftDirection,
                                               indexes As SortedSet(Of Int32), updateGroups As Boolean) As IEnumerable(Of IRange)
            Dim rangeList As IList(Of IRange)
            Select Case direction
                Case XlInsertShiftDirection.xlShiftToRight
                    rangeList = GetColumns(range, indexes, True)
                Case XlInsertShiftDirection.xlShiftDown
                    rangeList = GetRows(range, indexes, True, -1)
                Case Else
                    ' Only right and down shifts are supported.
                    Throw New NotSupportedException
            End Select

            'If we're inserting a row or column before or after the area where it expands a group we need to offset the new range.

            If indexes.Min = 1 Then
                Select Case direction
                    Case XlInsertShiftDirection.xlShiftToRight
                        rangeList(0) = rangeList(0).Offset(0, 1)
                    Case XlInsertShiftDirection.xlShiftDown
                        rangeList(0) = rangeList(0).Offset(1, 0)

                End Select
            End If

            Return rangeList

        End Function

        Friend Shared Sub InsertRanges(range As IRange, direction As XlInsertShiftDirection, ranges As IEnumerable(Of IRange),
                                       updateGroups As Boolean)
            For Each subRange In ranges
                Dim copyOrigin = XlInsertFormatOrigin.xlFormatFromLeftOrAbove
                ' Blocks that start past the region's end are moved back to start on its last row
                ' or column. A block at row 12 in a region ending at row 10 moves up 2.
                If subRange.RowFirst > range.RowLast Then
                    subRange = subRange.Offset(range.RowLast - subRange.RowFirst, 0)
                End If
                If subRange.ColumnFirst > range.ColumnLast Then
                    subRange = subRange.Offset(0, range.ColumnLast - subRange.ColumnFirst)
                End If

                ' Inserting at the region's second column copies formats from the right or below,
                ' not from the left or above.
                If subRange.Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1) =
                   range.Columns(2).Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1) Then
                    copyOrigin = XlInsertFormatOrigin.xlFormatFromRightOrBelow
                End If

                ' With updateGroups the whole row or column is inserted, shifting everything
                ' across the sheet. Otherwise only the block's own cells shift.
                If updateGroups Then
                    Select Case direction
                        Case XlInsertShiftDirection.xlShiftToRight
                            subRange.EntireColumn.Insert(direction, copyOrigin)
                        Case XlInsertShiftDirection.xlShiftDown
                            subRange.EntireRow.Insert(direction, copyOrigin)
                    End Select
                Else
                    subRange.Insert(direction, copyOrigin)
                End If

            Next
        End Sub

        Friend Shared Function GetDeleteRanges(range As IRange, direction As XlDeleteShiftDirection, indexes As SortedSet(Of Int32)) As IEnumerable(Of IRange)
            Dim rangeList As IEnumerable(Of IRange) = Nothing
            ' Any other direction returns Nothing.
            Select Case direction
                Case XlDeleteShiftDirection.xlShiftToLeft
                    rangeList = GetColumns(range, indexes, False, 1)
                Case XlDeleteShiftDirection.xlShiftUp
                    rangeList = GetRows(range, indexes, False, 0)
            End Select
            Return rangeList

        End Function

        Friend Shared Sub DeleteRanges(destinationRegion As IRange, destinationRange As IRange, direction As XlDeleteShiftDirection,
                                       ranges As IEnumerable(Of IRange),
                                       updateGroups As Boolean)
            For Each subRange In ranges
                ' When a block is the whole region, destinationRange is cleared and nothing is
                ' deleted, so the region's cells stay in place.
                If subRange.Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1) =
                   destinationRegion.Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1) Then
                    destinationRange.Clear()
                ElseIf updateGroups Then
                    Select Case direction
                        Case XlDeleteShiftDirection.xlShiftUp
                            subRange.EntireRow.Delete(direction)
                        Case XlDeleteShiftDirection.xlShiftToLeft
                            subRange.EntireColumn.Delete(direction)
                    End Select
                Else
                    subRange.Delete(direction)
                End If

            Next
        End Sub

        ''' <summary>
        ''' Determines whether a formula text is likely to be for a formula list item.
        ''' </summary>
        ''' <param name="formulaText">The formula text to test.</param>
        ''' <returns>Returns True if the formulaText is likely to be a list item.</returns>
        ''' <remarks></remarks>
        Public Shared Function IsFormulaListItem(formulaText As String) As Boolean
            'Wrapped in "If(True", C304, "LI({0},{1}))"
            Return Not String.IsNullOrWhiteSpace(formulaText) AndAlso Regex.IsMatch(formulaText, "\bLI\(")

        End Function

        ''' <summary>
        ''' Gets common indexes for function code elements for text in the two cells
        ''' </summary>
        ''' <param name="functionText1">The formula text of the first cell.</param>
        ''' <param name="functionText2">The formula text of the second cell.</param>
        ''' <param name="functions1">The collection of functions in the first cell.</param>
        ''' <param name="functions2">The collection of functions in the second cell.</param>
        ''' <returns>A collection of drills downs that are common to both cells' function path.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetComparableDrillDowns(functionText1 As String, functionText2 As String,
                                                       functions1 As ICollection(Of [Function]), functions2 As ICollection(Of [Function])) As IDictionary(Of String, ICollection(Of DrillDown))
            Dim results As New Dictionary(Of String, ICollection(Of DrillDown))
            ' Identical texts give one entry with no drill downs.
            If functionText1 = functionText2 Then
                results.Add(functionText1, New DrillDown() {})
            Else
                ' The first call gets its own throwaway list. Each call clears and refills the
                ' list it is given, so functions2 is rebuilt on both lines. Only drill downs
                ' present on both sides under DrillDownComparer, and having a CompareValue column,
                ' are kept.
                Dim drillDowns As IEnumerable(Of DrillDown) = GetFunctionTextDrilldowns(functionText1, Nothing).Intersect(GetFunctionTextDrilldowns(functionText2, functions2), New DrillDownComparer).Where(Function(dd) dd.Columns.Any(Function(c) c.CompareType = CompareType.CompareValue))
                ' This call fills functions1, which the visibility step for drillDowns reads
                ' further down.
                Dim drillDowns2 As IEnumerable(Of DrillDown) = GetFunctionTextDrilldowns(functionText2, functions2).Intersect(GetFunctionTextDrilldowns(functionText1, functions1), New DrillDownComparer).Where(Function(dd) dd.Columns.Any(Function(c) c.CompareType = CompareType.CompareValue))


                If drillDowns.Any Then
                    Dim userValues = GetUserValuesFromCellText(functionText1, functions1, 0)
                    drillDowns.ResolveVisibilities(functions1.First, userValues)
                    drillDowns = drillDowns.Where(Function(dd) dd.IsVisible)
                End If
                If drillDowns2.Any Then
                    Dim userValues = GetUserValuesFromCellText(functionText2, functions2, 0)
                    drillDowns2.ResolveVisibilities(functions2.First, userValues)
                    drillDowns2 = drillDowns2.Where(Function(dd) dd.IsVisible)
                End If
                results.Add(functionText1, drillDowns.ToArray)
                results.Add(functionText2, drillDowns2.ToArray)
            End If
            Return results
        End Function

        ''' <summary>
        ''' Gets a collection of drill downs from functions in used in the text.
        ''' </summary>
        ''' <param name="functionText">The text to extract functions from.</param>
        ''' <returns>Returns a enumeration of drill dwons each drill down is from the first parameter of the function.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetFunctionTextDrilldowns(functionText As String, Optional functions As ICollection(Of [Function]) = Nothing) As IEnumerable(Of DrillDown)
            Dim formula As String = functionText
            ' Locked formulas are unlocked first. 'SUM.LOCKED(' does not contain 'SUM(', so locked
            ' names would otherwise never be found.
            If IsLockedFormula(formula) Then
                formula = UnlockFormula(formula)
            End If
            If functions Is Nothing Then
                functions = New List(Of [Function])
            End If
            Dim returnValues As New Dictionary(Of Int32, IEnumerable(Of DrillDown))
            For Each fun As [Function] In FunctionManager.Functions
                ' Finds every occurrence of the name followed by '('. IndexOf with a string
                ' argument is case-sensitive.
                Dim index As Int32 = formula.IndexOf(fun.Name & "(")
                While index >= 0
                    If fun.Drilldowns IsNot Nothing Then
                        ' Only drill downs whose Visible text is true, or a formula starting with
                        ' '=', are kept.
                        Dim drillDowns As DrillDown() = Array_DeepClone.DeepClone(fun.Drilldowns.Where _
                                (Function(dd As DrillDown) _
                                    dd.Visible IsNot Nothing AndAlso (String_IsTrue.IsTrue(
                                        dd.Visible) OrElse
                                    dd.Visible.StartsWith("="))))
                        If drillDowns.Any Then
                            functions.Add(fun)
                            ' Keyed by position in the formula, so the results below come out in
                            ' formula order.
                            returnValues.Add(index, drillDowns)
                        End If
                    End If
                    index = formula.IndexOf(fun.Name & "(", index + 1)
                End While
            Next
            Dim drillDownList As List(Of DrillDown) = New List(Of DrillDown)
            ' functions is rebuilt in formula order, one entry per occurrence, so entry i matches
            ' the i-th function found. GetUserValuesFromCellText relies on this pairing.
            functions.Clear()
            For Each index As Integer In returnValues.Keys.OrderBy(Function(i) i)
                Dim drillDowns As IEnumerable(Of
                    DrillDown) =
                        returnValues(
                            index)
                drillDownList.AddRange(drillDowns)
                functions.Add(drillDowns.First().GetParent(Of [Function]))
            Next
            Return drillDownList


        End Function

        Public Shared Function GetUserValuesFromCellText(cellText As String, functions As ICollection(Of [Function]), index As Int32) As IEnumerable(Of String)
            Dim formula As String = cellText
            If IsLockedFormula(formula) Then
                formula = UnlockFormula(formula)
            End If
            Dim fun As [Function] = functions(index)
            ' depth counts how often this function occurs in functions up to index, and the
            ' formula is cut to that occurrence. With functions SUM, MAX, SUM and index 2, it cuts
            ' to the second 'SUM('. Each cut keeps the text from '(' on, and the name is put back
            ' in front afterwards. Text after the function is kept.
            Dim depth As Integer = functions.Take(index + 1).Count(Function(f) f Is fun)
            While depth > 0
                formula = formula.Substring(formula.IndexOf(fun.Name & "(") + fun.Name.Length)
                depth -= 1
            End While
            formula = fun.Name & formula

            Return fun.GetUserValuesFromFormulaText(formula)

        End Function

        ''' <summary>
        ''' Provides an XDIF worksheet based absolute address for a workbook range with the sheet and and workbook name in single quotes.
        ''' </summary>
        ''' <param name="range">The range to create the address from.</param>
        ''' <returns>A string representing an absolute address.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetWorksheetRangeAddress(range As IRange) As String
            ' Only the sheet name is included, with its quotes doubled: sheet Q1's gives
            ' 'Q1''s'!$A$1.
            Return "'" & range.Worksheet.Name.Replace("'", "''") & "'!" & range.Address(RowAbsolute:=True,
                                                                                        ColumnAbsolute:=True,
                                                                                        ReferenceStyle:=XlReferenceStyle.xlA1)

        End Function

        ''' <summary>
        ''' Gets a unioned range of the addresses provided addressed in the worksheet provided.
        ''' </summary>
        ''' <param name="addresses">Addresses from which to construct the range.</param>
        ''' <param name="worksheet">The worksheet from which to get the ranges addressed.</param>
        ''' <returns>A range containing all the subjects as a single range.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetRangeFromAddresses(addresses As IEnumerable(Of String), worksheet As IWorksheet) As IRange
            If addresses Is Nothing Then Throw New ArgumentNullException("addresses")
            If worksheet Is Nothing Then Throw New ArgumentNullException("worksheet")

            ' Returns Nothing when addresses is empty.
            Dim returnValue As IRange = Nothing

            Dim app As IApplication = DirectCast(worksheet, IExcelObject).Application
            For Each address In addresses
                If returnValue IsNot Nothing Then
                    returnValue = app.Union(returnValue, worksheet.Range(address))
                Else
                    returnValue = worksheet.Range(address)
                End If
            Next

            Return returnValue
        End Function

    End Class

End Namespace
