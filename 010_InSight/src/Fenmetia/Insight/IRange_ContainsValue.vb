Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Provides extension methods for <see cref="IRange"></see> classes.
    ''' </summary>
    Public Module IRange_ContainsValue

#Region " Members "

        ''' <summary>
        ''' Returns <c>True</c> if the specified <paramref name="range"></paramref> contains the specified
        ''' value; otherwise, returns <c>False</c>.
        ''' </summary>
        ''' <param name="range">The range to search.</param>
        ''' <param name="value">The value to be compared.</param>
        ''' <param name="trimToUsedRange">Specify <c>True</c> to trim the specified <paramref name="range"></paramref>
        ''' to the range used.</param>
        ''' <param name="onlyInsightFormulas">Specify <c>True</c> to return only cells containing the specified
        ''' <paramref name="value"></paramref> and containing Insight formulas. Specify <c>False</c> to
        ''' return any cell containing the specified <paramref name="value"></paramref>.</param>
        <Extension()>
        Public Function ContainsValue(ByVal range As IRange, ByVal value As Object, ByVal trimToUsedRange As Boolean, ByVal onlyInsightFormulas As Boolean) As Boolean
            ' This is only a Nothing test on the search result.
            Return GetFirstCellContainingValues(range, New Object() {value}, trimToUsedRange, onlyInsightFormulas) IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns the first cell in the specified <paramref name="range"></paramref> containing the specified
        ''' <paramref name="value"></paramref> or returns <c>Nothing</c> if the <paramref name="value"></paramref>
        ''' is not found.
        ''' </summary>
        ''' <param name="range">The range to search.</param>
        ''' <param name="value">The value to be compared.</param>
        ''' <param name="trimToUsedRange">Specify <c>True</c> to trim the specified <paramref name="range"></paramref>
        ''' to the range used.</param>
        ''' <param name="onlyInsightFormulas">Specify <c>True</c> to return only cells containing the specified
        ''' <paramref name="value"></paramref> and containing Insight formulas. Specify <c>False</c> to
        ''' return any cell containing the specified <paramref name="value"></paramref>.</param>
        <Extension()>
        Public Function GetFirstCellContainingValue(ByVal range As IRange, ByVal value As Object, ByVal trimToUsedRange As Boolean, ByVal onlyInsightFormulas As Boolean) As IRange
            Return GetFirstCellContainingValues(range, New Object() {value}, trimToUsedRange, onlyInsightFormulas)
        End Function

        ''' <summary>
        ''' Returns the first cell in the specified <paramref name="range"></paramref> containing any of the values
        ''' from <paramref name="values"></paramref> or returns <c>Nothing</c> if no match is found.
        ''' </summary>
        ''' <param name="range">The range to search.</param>
        ''' <param name="values">The values to be compared.</param>
        ''' <param name="trimToUsedRange">Specify <c>True</c> to trim the specified <paramref name="range"></paramref>
        ''' to the range used.</param>
        ''' <param name="onlyInsightFormulas">Specify <c>True</c> to return only cells containing the specified
        ''' <paramref name="values"></paramref> and containing Insight formulas. Specify <c>False</c> to
        ''' return any cell containing the specified <paramref name="values"></paramref>.</param>
        <Extension()>
        Public Function GetFirstCellContainingValues(ByVal range As IRange, ByVal values As IEnumerable, ByVal trimToUsedRange As Boolean, ByVal onlyInsightFormulas As Boolean) As IRange

            ' Get the underlying values for the Enum types
            Dim compareValues As New List(Of Object)
            For Each value In values
                If TypeOf value Is [Enum] Then
                    ' A boxed enum never Equals a boxed number, so each enum is converted to
                    ' Double, the type numeric cells hold. For example, a member with value 3 is
                    ' compared as Double 3.
                    compareValues.Add(Convert.ToDouble(value))
                Else
                    compareValues.Add(value)
                End If
            Next

            ' compareValues is a List(Of Object) and only three arguments are passed, so this
            ' binds to the private overload and not back to this one.
            If Not onlyInsightFormulas Then
                ' Faster just to compare the values.
                Return GetFirstCellContainingValues(range, compareValues, trimToUsedRange)
            Else

                Dim formulas(,) As Object
                ' Each read uses its own clone, disposed right after, so range itself is not
                ' disposed here.
                Using rng As IRange = range.Clone
                    formulas = rng.ToArrayFormulas(trimToUsedRange)
                End Using

                Dim cellValues(,) As Object
                Using rng As IRange = range.Clone
                    cellValues = rng.ToArrayValues(trimToUsedRange)
                End Using

                Dim formulaStrings = DropFormulasHelper.GetDroppableFormulas(False)

                ' The formulas array is indexed with the bounds of the values array, so both reads
                ' must return arrays of the same shape.
                For row As Integer = cellValues.GetLowerBound(0) To cellValues.GetUpperBound(0)
                    For col As Integer = cellValues.GetLowerBound(1) To cellValues.GetUpperBound(1)
                        ' A cell matches only if its formula text passes the Contains test against
                        ' formulaStrings and its value is in compareValues.
                        If Convert.ToString(formulas(row, col)).Contains(formulaStrings) AndAlso
                            compareValues.Contains(cellValues(row, col)) Then

                            ' Rows are scanned in the outer loop, so the first match in reading
                            ' order wins. The +1 maps an array index to the 1-based cell index of
                            ' range, which holds only when the arrays start at 0.
                            Return range.Item(row + 1, col + 1)

                        End If
                    Next
                Next

                ' No match.
                Return Nothing

            End If

        End Function

        ''' <summary>
        ''' Returns the first cell in the specified <paramref name="range"></paramref> containing any of the values
        ''' from <paramref name="values"></paramref> or returns <c>Nothing</c> if no match is found.
        ''' </summary>
        ''' <param name="range">The range to search.</param>
        ''' <param name="values">The values to be compared.</param>
        ''' <param name="trimToUsedRange">Specify <c>True</c> to trim the specified <paramref name="range"></paramref>
        ''' to the range used.</param>
        <Extension()>
        Private Function GetFirstCellContainingValues(ByVal range As IRange, ByVal values As IList(Of Object), ByVal trimToUsedRange As Boolean) As IRange

            Dim vals(,) As Object = range.ToArrayValues(trimToUsedRange)

            For row As Integer = vals.GetLowerBound(0) To vals.GetUpperBound(0)
                For col As Integer = vals.GetLowerBound(1) To vals.GetUpperBound(1)
                    ' Contains uses Equals, so the type must match as well: Integer 3 does not
                    ' match a cell holding Double 3.
                    If values.Contains(vals(row, col)) Then
                        Return range.Cells(row + 1, col + 1)
                    End If
                Next
            Next

            ' No match.
            Return Nothing

        End Function

#End Region

    End Module
End Namespace
