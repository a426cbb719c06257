' Small extension helpers that work on their own, with no shared state and no set order of calls.
' They clip a range to its sheet's used range and detect whether a workbook holds any VBA code.
' They resize object arrays with a fill value, read a column, and rebase a 2-D array to zero. They
' also count substring or regex matches and rebuild a multi-area range with its areas sorted by
' position.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Text.RegularExpressions

Namespace Fenmetia.Insight
Public Module IRange_WithinusedRange
    <Extension()> _
    Public Function WithinUsedRange(range As IRange) As IRange
        Return range.Application.Intersect(range.Worksheet.UsedRange, range)
    End Function

End Module

Public Module IWorkbook_HasMacros
    <Extension()> _
    Public Function HasMacros(target As IWorkbook) As Boolean
        ' Without VBA project access the project is Nothing, and the result is False rather than
        ' an error.
        Dim vbProj As IVBProject = Nothing
        vbProj = target.VBProject 'Trust center may disable.

        If vbProj IsNot Nothing Then
            For Each vbComp As IVBComponent In vbProj.VBComponents
                'is sheet/workbook w/ extended procedures.
                If vbComp.CodeModule.CountOfLines > 0 Then Return True
            Next
        End If
        Return False
    End Function

End Module

Public Module ObjectArray_Resize

    <Extension()>
    Public Function Resize(target As Object(), x As Integer, Optional fillValue As Object = Nothing) As Object()
        If Not x = 0 Then
            Dim newArray As Object() = target
            ' ReDim Preserve allocates a new array and copies, so the caller's array is left as it
            ' was. A negative x shrinks it. For example, length 3 with x=2 gives length 5, with
            ' indices 3 and 4 set to fillValue.
            ReDim Preserve newArray(target.Length + x - 1)
            For i As Integer = target.Length To newArray.Length - 1
                newArray(i) = fillValue
            Next
            Return newArray
        Else
            Return target
        End If
    End Function

    <Extension()>
    Public Function Resize(target As Object(,), x As Integer, y As Integer, Optional fillValue As Object = Nothing) As Object(,)
        ' x and y are added to each dimension's length and may be negative. A 2x2 array with x=1,
        ' y=0 becomes 3x2, with row 2 filled.
        If Not (x = 0 And y = 0) Then
            Dim newArray(target.GetLength(0) + x - 1, target.GetLength(1) + y - 1) As Object
            For i As Integer = 0 To newArray.GetLength(0) - 1
                For j As Integer = 0 To newArray.GetLength(1) - 1
                    ' Source cells are read by zero-based index, so this assumes a zero-based
                    ' target.
                    If i > target.GetLength(0) - 1 OrElse j > target.GetLength(1) - 1 Then
                        newArray(i, j) = fillValue
                    Else
                        newArray(i, j) = target(i, j)
                    End If
                Next
            Next
            Return newArray
        Else
            Return target
        End If
    End Function
End Module

Public Module ObjectArray_GetColumn
    <Extension()>
    Public Function GetColumn(target As Object(,), colIndex As Integer) As Object()
        ' Rows run from the array's own lower bound, so colIndex must use the same base (for
        ' example 1 for 1-based arrays).
        Return Enumerable.Range(target.GetLowerBound(0), target.GetLength(0)) _
            .Select(Function(rowIndex) target(rowIndex, colIndex)).ToArray
    End Function
End Module

Public Module ObjectArray_ToZeroBasedArray
    <Extension()>
    Friend Function ToZeroBasedArray(fromArray As Object(,)) As Object(,)
        Dim lowerRow As Integer = fromArray.GetLowerBound(0)
        Dim lowerColumn As Integer = fromArray.GetLowerBound(1)
        Dim rowCount As Integer = fromArray.GetLength(0)
        Dim columnCount As Integer = fromArray.GetLength(1)
        Dim zeroBasedArray(rowCount - 1, columnCount - 1) As Object
        ' The whole array is copied as one flat block into a zero-based array with the same row
        ' and column counts.
        Array.Copy(fromArray, Math.Max(lowerRow, lowerColumn), zeroBasedArray, 0, fromArray.Length)
        Return zeroBasedArray
    End Function
End Module

Public Module String_Count
    ''' <summary>
    ''' Counts the number of times the text appears in the string.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="value">string of that the target string is being counted against.</param>
    ''' <returns></returns>
    <Extension>
    Public Function Count(target As String, value As String, Optional useRegex As Boolean = False) As Integer
        Dim matchCount As Integer = 0
        If useRegex Then
            matchCount = Regex.Matches(target, value).Count
        Else 'default is to count using straight string functions
            ' Splitting gives one more piece than there are separators. "a,b,c" split on "," gives
            ' 3 pieces, so the count is 2.
            matchCount = target.Split(New String() {value}, StringSplitOptions.None).Count - 1
        End If
        Return matchCount
    End Function
End Module


Public Module IRange_Ordered
    <Runtime.CompilerServices.Extension()>
    Public Function Ordered(target As IRange, Optional sortByColumn As Boolean = False) As IRange
        Dim rngs As List(Of IRange)

        If sortByColumn Then
            ' Areas are sorted by column and then row, so areas in the same column come out top to
            ' bottom.
            rngs = (From rng As IRange In target.Areas
                    Order By rng.Column, rng.Row).ToList
        Else
            rngs = (From rng As IRange In target.Areas
                    Order By rng.Row, rng.Column).ToList
        End If

        Dim orderedRange As IRange = Nothing
        If rngs IsNot Nothing Then
            ' The sorted areas are joined back into a single range in this order.
            orderedRange = rngs.Combine
        End If
        Return orderedRange
    End Function
End Module

End Namespace
