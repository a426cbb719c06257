Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Class ConditionalFormatHelpers

        Public Shared Sub MakeFormatingStatic(ByVal worksheet As IWorksheet)

            ' The loop runs over a clone of the used range, which is disposed when the loop ends.
            Using workingRange As IRange = worksheet.UsedRange.Clone()
                For Each cell As IRange In workingRange

                    Dim cellAddress As String = cell.Address(True, True, XlReferenceStyle.xlA1, False, Nothing)
                    If cell.FormatConditions.Any() Then
                        Dim formatCondition As IFormatCondition = GetMetFormatCondition(cell)
                        If formatCondition IsNot Nothing Then SetCellFormatingToFormatCondition(cell, formatCondition)
                        ' Rules are deleted even when none was met, so the cell then keeps only
                        ' its own formatting.
                        cell.FormatConditions.Delete()
                        ExcelStateManager.Sleep()

                    End If
                Next
            End Using

        End Sub

        Private Shared Sub SetCellFormatingToFormatCondition(ByVal cell As IRange, ByVal formatCondition As IFormatCondition)

            cell.Interior.ColorIndex = formatCondition.Interior.ColorIndex
            ' Color is written after ColorIndex, so the RGB value is the one that remains.
            cell.Interior.Color = formatCondition.Interior.Color
            cell.Font.ColorIndex = formatCondition.Font.ColorIndex
        End Sub


        Public Shared Function GetMetFormatCondition(ByVal cell As IRange) As IFormatCondition
            For Each formatCondition As IFormatCondition In cell.FormatConditions
                Select Case formatCondition.Type

                    Case XlFormatConditionType.xlCellValue

                        Dim strCellValue As String = Convert.ToString(cell.Value(XlRangeValueDataType.xlRangeValueDefault))

                        Select Case formatCondition.Operator

                            Case xlOperator.xlBetween
                                If strCellValue >= formatCondition.Formula1 AndAlso strCellValue <= formatCondition.Formula2 Then Return formatCondition


                            Case xlOperator.xlNotBetween
                                If strCellValue <= formatCondition.Formula1 OrElse strCellValue >= formatCondition.Formula2 Then Return formatCondition

                            Case xlOperator.xlGreater

                                If strCellValue > formatCondition.Formula1 Then Return formatCondition

                            Case xlOperator.xlGreaterEqual
                                If strCellValue >= formatCondition.Formula1 Then Return formatCondition

                            Case xlOperator.xlLess
                                If strCellValue < formatCondition.Formula1 Then Return formatCondition

                            Case xlOperator.xlLessEqual
                                If strCellValue <= formatCondition.Formula1 Then Return formatCondition

                            Case xlOperator.xlNotEqual
                                If Not strCellValue.Equals(formatCondition.Formula1) Then Return formatCondition

                        End Select
                    Case XlFormatConditionType.xlExpression

                        ' Try the formula as written first; the shifted copy below is only
                        ' evaluated if this is not True.
                        If formatCondition.Application.Evaluate(formatCondition.Formula1).Equals(True) Then Return formatCondition

                        Dim formula As String = formatCondition.Formula1

                        ' Take the leftmost column across all areas of the rule's range, because
                        ' relative references in the rule are written for that column. For
                        ' example, with B2:B10,D2:D10 it is 2, so for cell D5 the offset is 2.
                        Dim firstColumn As Integer = Int32.MaxValue
                        For Each area As IRange In formatCondition.AppliesTo.Areas
                            Dim column As Integer = area.ColumnFirst
                            If column >= firstColumn Then Continue For
                            firstColumn = column
                        Next
                        Dim offset As Integer = cell.Column - firstColumn

                        For Each Reference As String In ExcelReferenceManager.GetReferences(formula)
                            ' A reference beginning with "$" has an absolute column and is left
                            ' unshifted. Only column offsets are applied, never row offsets.
                            If Reference.IndexOf("$") = 0 Then Continue For

                            Dim sheetRange As IRange = cell.Worksheet.Range(Reference).Offset(0, offset)
                            formula = System.Text.RegularExpressions.Regex.Replace(formula, "(?<![\w$])" & System.Text.RegularExpressions.Regex.Escape(Reference) & "(?![\w$])", Function(m) sheetRange.Address(True, True, XlReferenceStyle.xlA1, False, Nothing))
                        Next

                        If formatCondition.Application.Evaluate(formula).Equals(True) Then Return formatCondition

                    Case Else
                        ' Any other rule type aborts the whole sheet. Cells processed earlier keep
                        ' their static colours, and their rules stay deleted.
                        Throw New NotImplementedException()

                End Select
            Next

            ' Nothing means no rule matched, or there were no rules.
            Return Nothing

        End Function

    End Class

End Namespace
