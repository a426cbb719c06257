Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Module IRange_GetCellsWithFormulas

    ''' <summary>
    ''' Gets All cells with formulas.
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Entry cells with errors such as #N/A do not contain formulas.
    ''' Calls to Evaluate('formula') or select result of a formula typiclly 
    ''' without the resulting cell containing a formula.</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function GetCellsWithFormulas(range As IRange, Optional includeCellsWithErrors As Boolean = True) As IRange
        ' A single cell is checked directly because, for one cell, Excel's SpecialCells searches
        ' the sheet's whole used range instead of that cell.
        If range.Count > 1 Then
            Dim cellTypes As XlSpecialCellsValue = XlSpecialCellsValue.xlNumbers Or XlSpecialCellsValue.xlTextValues Or XlSpecialCellsValue.xlLogical
            If includeCellsWithErrors Then cellTypes = cellTypes Or XlSpecialCellsValue.xlErrors
            Return range.SpecialCells(XlCellType.xlCellTypeFormulas, cellTypes) 'If target.SpecialCells gets a range with no formula it errors out on .Cells in calling procedure.
        Else 'single cell range may or may not have formula (may be a literal get/set.
            If FormulaString(range).StartsWith("=") Then
                ' A single formula cell showing an error is left out only when
                ' includeCellsWithErrors is False.
                If (includeCellsWithErrors OrElse (Not UserValuesManager.IsError(range.Value(XlRangeValueDataType.xlRangeValueDefault), False))) Then
                    Return range
                End If
            End If
        End If
        ' Nothing means the single cell holds no formula, or holds one whose error result was
        ' excluded.
        Return Nothing
    End Function
End Module
End Namespace
