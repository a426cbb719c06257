Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IWorkSheet_ActualUsedRange

    ''' <summary>
    ''' Gets the actual used range of worksheet
    ''' </summary>
    ''' <param name="target"></param>
    ''' <returns></returns>
    ''' <remarks>A worksheet UsedRange may not reflect an actual used range if a macro
    ''' sets extra formatting.</remarks>
    <Extension()>
    Public Function ActualUsedRange(ByVal target As IWorksheet) As IRange

        Dim usedRange As IRange = target.UsedRange

        If usedRange IsNot Nothing Then
            Dim maxRange As IRange
            Dim maxRow, maxColumn As Integer

            ' Searching backwards with no start cell wraps to the end, so this finds the last row
            ' holding any content. It looks in formulas, which covers constants too.
            maxRange = usedRange.Find("*", Nothing, xlFindLookIn.xlFormulas, xlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious, False, False, Nothing)
            ' With no content found, the UsedRange bounds are kept unchanged.
            maxRow = If(maxRange Is Nothing, usedRange.RowLast, maxRange.Row)

            maxRange = usedRange.Find("*", Nothing, xlFindLookIn.xlFormulas, xlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious, False, False, Nothing)
            maxColumn = If(maxRange Is Nothing, usedRange.ColumnLast, maxRange.Column)

            ' The top-left corner comes from UsedRange, so only trailing rows and columns that
            ' merely carry formatting are trimmed.
            usedRange = target.Range(usedRange.Row, maxRow, usedRange.Column, maxColumn)
        End If

        Return usedRange
    End Function

End Module
End Namespace
