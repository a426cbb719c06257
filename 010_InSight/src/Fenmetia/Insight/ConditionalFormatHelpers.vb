' Turns conditional formatting on a worksheet into fixed cell formatting. MakeFormatingStatic
' visits each cell of the used range that has rules. For each such cell, GetMetFormatCondition
' finds the first rule the cell satisfies now, that rule's colours are copied onto the cell, and
' then all of the cell's rules are deleted. Cell-value rules are judged with CompareToFormula,
' which compares numbers when both sides parse and text otherwise. Expression rules are evaluated
' through the application after their relative references are shifted from the rule's anchor cell
' to the cell being tested.
Imports System.Globalization
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Class ConditionalFormatHelpers

        Public Shared Sub MakeFormatingStatic(ByVal worksheet As IWorksheet)

            ' Walks a clone of the used range, which is disposed when the Using block ends; cells
            ' without rules are left untouched.
            Using workingRange As IRange = worksheet.UsedRange.Clone()
                For Each cell As IRange In workingRange

                    Dim cellAddress As String = cell.Address(True, True, XlReferenceStyle.xlA1, False, Nothing)
                    If cell.FormatConditions.Any() Then
                        ' When no rule is met, Nothing comes back and the cell keeps its own
                        ' colours, but its rules are still deleted below. A rule type other than
                        ' cell value or expression throws here and ends the whole walk.
                        Dim formatCondition As IFormatCondition = GetMetFormatCondition(cell)
                        If formatCondition IsNot Nothing Then SetCellFormatingToFormatCondition(cell, formatCondition)
                        cell.FormatConditions.Delete()
                        ExcelStateManager.Sleep()

                    End If
                Next
            End Using

        End Sub

        ''' <summary>
        ''' Only the fill colour index, the fill colour and the font colour index are carried over.
        ''' Color is written after ColorIndex, so it is the last fill value applied.
        ''' </summary>
        Private Shared Sub SetCellFormatingToFormatCondition(ByVal cell As IRange, ByVal formatCondition As IFormatCondition)

            cell.Interior.ColorIndex = formatCondition.Interior.ColorIndex
            cell.Interior.Color = formatCondition.Interior.Color
            cell.Font.ColorIndex = formatCondition.Font.ColorIndex
        End Sub

        ''' <summary>
        ''' Returns negative, zero or positive, like CompareTo. The leading "=" is removed from the
        ''' stored formula. The cell text is parsed in the current culture and the bound in the
        ''' invariant culture. If both parse, the numbers are compared, so "12" against "=10" gives
        ''' 1. Otherwise the strings are compared ordinally, so an empty cell ("") against "=10"
        ''' counts as less.
        ''' </summary>
        Private Shared Function CompareToFormula(ByVal strCellValue As String, ByVal formula As String) As Integer
            Dim bound As String = If(formula IsNot Nothing AndAlso formula.StartsWith("="), formula.Substring(1), formula)
            Dim numValue, numBound As Double
            If Double.TryParse(strCellValue, NumberStyles.Float, CultureInfo.CurrentCulture, numValue) AndAlso Double.TryParse(bound, NumberStyles.Float, CultureInfo.InvariantCulture, numBound) Then Return numValue.CompareTo(numBound)
            Return String.CompareOrdinal(strCellValue, bound)
        End Function


        ''' <summary>
        ''' Returns the first rule, in the cell's rule order, whose condition holds, or Nothing if
        ''' none does.
        ''' </summary>
        Public Shared Function GetMetFormatCondition(ByVal cell As IRange) As IFormatCondition
            For Each formatCondition As IFormatCondition In cell.FormatConditions
                Select Case formatCondition.Type

                    Case XlFormatConditionType.xlCellValue

                        Dim strCellValue As String = Convert.ToString(cell.Value(XlRangeValueDataType.xlRangeValueDefault))

                        Select Case formatCondition.Operator

                            ' Between includes both ends, so 5 with bounds 1 and 5 matches;
                            ' not-between below is strictly outside, so 5 does not match there.
                            Case xlOperator.xlBetween
                                If CompareToFormula(strCellValue, formatCondition.Formula1) >= 0 AndAlso CompareToFormula(strCellValue, formatCondition.Formula2) <= 0 Then Return formatCondition


                            Case xlOperator.xlNotBetween
                                If CompareToFormula(strCellValue, formatCondition.Formula1) < 0 OrElse CompareToFormula(strCellValue, formatCondition.Formula2) > 0 Then Return formatCondition

                            Case xlOperator.xlGreater

                                If CompareToFormula(strCellValue, formatCondition.Formula1) > 0 Then Return formatCondition

                            Case xlOperator.xlGreaterEqual
                                If CompareToFormula(strCellValue, formatCondition.Formula1) >= 0 Then Return formatCondition

                            Case xlOperator.xlLess
                                If CompareToFormula(strCellValue, formatCondition.Formula1) < 0 Then Return formatCondition

                            Case xlOperator.xlLessEqual
                                If CompareToFormula(strCellValue, formatCondition.Formula1) <= 0 Then Return formatCondition

                            Case xlOperator.xlNotEqual
                                If CompareToFormula(strCellValue, formatCondition.Formula1) <> 0 Then Return formatCondition

                            Case xlOperator.xlEqual
                                If CompareToFormula(strCellValue, formatCondition.Formula1) = 0 Then Return formatCondition

                        End Select
                    Case XlFormatConditionType.xlExpression

                        ' A formula without references is tried as written first; the shifted copy
                        ' below is only evaluated if this is not True.
                        If Not ExcelReferenceManager.GetReferences(formatCondition.Formula1).Any() AndAlso formatCondition.Application.Evaluate(formatCondition.Formula1).Equals(True) Then Return formatCondition

                        ' The formula is copied, so each reference can be rewritten for this cell
                        ' without changing the rule itself.
                        Dim formula As String = formatCondition.Formula1

                        ' Take the top row and the leftmost column across all areas of the rule's range,
                        ' because relative references in the rule are written for that cell. For
                        ' example, with B2:B10,D2:D10 they are 2 and 2, so for cell D5 the offsets are 3 and 2.
                        Dim firstRow As Integer = Int32.MaxValue
                        Dim firstColumn As Integer = Int32.MaxValue
                        For Each area As IRange In formatCondition.AppliesTo.Areas
                            If area.RowFirst < firstRow Then firstRow = area.RowFirst
                            Dim column As Integer = area.ColumnFirst
                            If column >= firstColumn Then Continue For
                            firstColumn = column
                        Next
                        ' Both offsets are zero at the anchor cell, so there the formula keeps its
                        ' original references.
                        Dim offset As Integer = cell.Column - firstColumn
                        Dim rowOffset As Integer = cell.Row - firstRow

                        For Each Reference As String In ExcelReferenceManager.GetReferences(formula)
                            ' A reference beginning with "$" has an absolute column, and one with "$" before
                            ' its row number (or with no row, a whole column) an absolute row: such parts are
                            ' left unshifted.
                            Dim cellPart As String = Reference.Substring(Reference.LastIndexOf("!"c) + 1)
                            Dim rowAbsolute As Boolean = System.Text.RegularExpressions.Regex.IsMatch(cellPart, "\$\d") OrElse Not cellPart.Any(AddressOf Char.IsDigit)
                            Dim columnAbsolute As Boolean = Reference.IndexOf("$") = 0
                            If columnAbsolute AndAlso rowAbsolute Then Continue For

                            ' Moves the reference only along its relative parts. For example, $A2
                            ' with a row offset of 3 becomes $A$5.
                            Dim sheetRange As IRange = cell.Worksheet.Range(Reference).Offset(If(rowAbsolute, 0, rowOffset), If(columnAbsolute, 0, offset))
                            ' The lookarounds stop a reference from matching inside a longer one,
                            ' so A1 does not hit AA1, A10 or $A1. The new text is fully absolute,
                            ' so a later reference in this loop cannot match it and shift it
                            ' again. A MatchEvaluator inserts its "$" signs literally instead of
                            ' as substitution groups.
                            formula = System.Text.RegularExpressions.Regex.Replace(formula, "(?<![\w$])" & System.Text.RegularExpressions.Regex.Escape(Reference) & "(?![\w$])", Function(m) sheetRange.Address(True, True, XlReferenceStyle.xlA1, False, Nothing))
                        Next

                        ' Only a Boolean True selects the rule; a non-zero number or an error
                        ' result does not.
                        If formatCondition.Application.Evaluate(formula).Equals(True) Then Return formatCondition

                    Case Else
                        Throw New NotImplementedException()

                End Select
            Next

            Return Nothing

        End Function

    End Class

End Namespace
