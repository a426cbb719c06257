' Replaces selected worksheet formulas with their current values. DropFormulas narrows the target
' to the used cells that hold formulas, sets calculation to manual, turns off list formula
' autofill and clears any active filter. It then asks GetCellsToDrop which cells qualify.
' GetCellsToDrop marks cells by function-name patterns, adjusted by the drop mode, and groups them
' into whole areas, vertical runs or single cells. Each chosen range is rewritten from its value,
' and the Finally block restores the saved settings and filter even if a write fails.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Module IRange_DropFormulas

        '''<summary>
        '''Returns the list of cells to drop in the given range based on the given "dropMode"
        '''</summary>
        <Extension>
        Public Function GetCellsToDrop(target As IRange, formulaNames As IEnumerable(Of String), dropMode As DropMode,
                                       Optional externalLinks As IEnumerable(Of String) = Nothing) As ICollection(Of IRange)
            Dim wb = target.Worksheet.Parent
            ' Each name becomes a pattern that needs an operator, comma, whitespace or bracket
            ' before it, then optional @ signs, an optional .LOCKED part and "(". So "sum" matches
            ' "=SUM(" or "+@SUM(" in the uppercased formula. The name "LI" becomes "\b", a word
            ' boundary, which any formula containing a letter or digit satisfies.
            Dim regexFormulaNames As List(Of String) =
                (From i In formulaNames
                 Select If(i = "LI", "\b", String.Format("[\s\,{0}]@*{1}({2})?\(", "&\+\-\*\/\%\^\=\<\>\(\)", i.ToUpper, ".LOCKED"))).ToList

            ' The workbook name is only needed for the external-reference test, which runs in
            ' DropLinks mode alone.
            Dim wbCodeName = If(dropMode = DropMode.DropLinks, wb.Name, String.Empty)

            Dim cellsToDrop As New List(Of IRange)

            For Each rng In target.Areas
                Dim formulas = rng.ToArrayFormulas(False)

                Dim itemsToDrop As New List(Of Point)
                ' Columns are the outer loop and rows the inner one, so itemsToDrop comes out
                ' ordered down each column, which the run merging below relies on. Each Point
                ' holds the one-based row in X and the column in Y, as Cells.Item expects.
                For c = 0 To formulas.GetLength(1) - 1
                    For r = 0 To formulas.GetLength(0) - 1
                        Dim formula = Convert.ToString(formulas(r, c))
                        Dim hitTest = formula.StartsWith("=", StringComparison.Ordinal) AndAlso formula.Contains("(") _
                                         AndAlso formula.ToUpper.MatchesAny(regexFormulaNames)

                        Select Case dropMode
                            Case DropMode.DropLinks
                                ' DropLinks also drops any formula that ExcelReferenceManager
                                ' reports as referencing another workbook, even when no name
                                ' matched.
                                hitTest = hitTest OrElse ExcelReferenceManager.ReferencesOtherWorkbook(formula, wbCodeName, externalLinks)
                            Case DropMode.LeaveLinks
                                ' LeaveLinks keeps matched formulas that
                                ' RangeHelpers.IsLockedFormula flags. The other modes use the name
                                ' match alone.
                                hitTest = hitTest AndAlso Not RangeHelpers.IsLockedFormula(formula)
                        End Select

                        If hitTest Then itemsToDrop.Add(New Point(r + 1, c + 1))
                    Next
                Next

                Dim itemCount = formulas.GetLength(0) * formulas.GetLength(1)

                ' A hidden row or column found here disables both the whole-area shortcut and run
                ' merging, so each marked cell is then added on its own.
                Dim hasHiddenCells = rng.Columns(0).Any(Function(c) c.EntireColumn.Hidden) _
                                     OrElse rng.Rows(0).Any(Function(r) r.EntireRow.Hidden)

                ' A single-cell area fails itemCount > 1 and goes to the branch below, which still
                ' adds that one cell.
                If itemsToDrop.Count = itemCount AndAlso itemCount > 1 AndAlso Not hasHiddenCells Then
                    cellsToDrop.Add(rng) ' Y - Whole Area
                ElseIf itemsToDrop.Any() Then ' Y - Item(s) Specified Cell(s) Only
                    Dim app = CType(target, IExcelObject).Application

                    For i = 0 To itemsToDrop.Count - 1
                        Dim firstItem = itemsToDrop(i)
                        Dim lastItem = firstItem
                        ' Merges marked cells in consecutive rows of one column. Items
                        ' (1,2),(2,2),(3,2),(5,2) give rows 1–3 of column 2 as one run, then row 5
                        ' alone. Raising i here skips the merged items, because the For loop
                        ' continues from the updated i.
                        While Not hasHiddenCells AndAlso i < itemsToDrop.Count - 1 AndAlso
                              itemsToDrop(i + 1).Y = firstItem.Y AndAlso itemsToDrop(i + 1).X = lastItem.X + 1
                            i += 1
                            lastItem = itemsToDrop(i)
                        End While

                        If firstItem = lastItem Then
                            cellsToDrop.Add(rng.Cells.Item(firstItem.X, firstItem.Y))
                        Else
                            ' A run is built with Application.Range from its first and last cells,
                            ' and itemsToDrop(i) is the run's last item.
                            cellsToDrop.Add(app.Range(rng.Cells.Item(firstItem.X, firstItem.Y), rng.Cells.Item(itemsToDrop(i).X, itemsToDrop(i).Y)))
                        End If
                    Next
                End If
            Next

            Return cellsToDrop
        End Function

        '''<summary>
        '''Replace any cells beginning with "=" and containing "(" with their evaluated values.<para/>
        '''Used for function calculation cells with "LI" functions and dropping "RunExcel UDF" formulas from cells.
        '''</summary>
        ''' <returns>The number of cells which had their formulas dropped</returns>
        <Extension>
        Public Function DropFormulas(target As IRange, formulaNames As IEnumerable(Of String), dropMode As DropMode, Optional externalLinks As IEnumerable(Of String) = Nothing) As Integer
            ' This check comes before any Excel state changes, so a rejected call leaves the
            ' workbook as it was.
            If dropMode = Configuration.DropMode.DropLinks AndAlso externalLinks Is Nothing Then Throw New ArgumentNullException("externalLinks", "To drop references to other workbooks, a list of external links must be provided")

            Dim actualCellsInRange = CType(target, IExcelObject).Application.Intersect(target.Worksheet.ActualUsedRange, target)
            ' Both error checks cover the whole target and run before any setting is switched or
            ' cell written.
            DropFormulasHelper.ThrowIfErrorValues(target, "Drop", xlError.xlErrNA)
            DropFormulasHelper.ThrowIfErrorValues(target, "Drop", xlError.xlErrRef)

            ' If this is Nothing there are no formulas to drop, and 0 is returned without touching
            ' any settings.
            Dim cellsWithFormulas As IRange = actualCellsInRange.GetCellsWithFormulas(True)

            Dim result As Integer = 0

            If cellsWithFormulas IsNot Nothing Then

                ' v2.2.5 Set calculation to manual while dropping formulas as an attempt to address timeout issue. Index and Match was also timing out not taking advantage of
                ' volatile portions of array formula from the Excel side
                Dim previousCalculation = CType(cellsWithFormulas, IExcelObject).Application.Calculation
                Dim autoFill = CType(cellsWithFormulas, IExcelObject).Application.AutoCorrect.AutoFillFormulasInLists
                Dim autoFilterDefinition As AutoFilterInfo = Nothing

                Try
                    ' Remove calculations while dropping formulas
                    CType(cellsWithFormulas, IExcelObject).Application.Calculation = CalculationMode.Manual
                    ' Remove autofill while dropping formulas
                    CType(cellsWithFormulas, IExcelObject).Application.AutoCorrect.AutoFillFormulasInLists = False

                    ' Showing filtered-out rows before GetCellsToDrop stops them counting as
                    ' hidden, which would otherwise force cell-by-cell drops. The saved filter is
                    ' reapplied in Finally.
                    If cellsWithFormulas.HasFiltering AndAlso target.Worksheet.FilterMode Then
                        With target.Worksheet
                            autoFilterDefinition = .GetAutoFilter
                            .ShowAllData()
                        End With
                    End If

                    Dim cellsToDrop = GetCellsToDrop(cellsWithFormulas, formulaNames, dropMode, externalLinks)

                    For Each rng In cellsToDrop
                        ' Value holds the computed result, which can be a String, an Integer error
                        ' code, an Object(,) for a multi-cell range, or another scalar.
                        Dim formula As Object = rng.Value(XlRangeValueDataType.xlRangeValueDefault)
                        Dim formulaAsString = TryCast(formula, String)
                        Dim formulaAsObjectArray = TryCast(formula, Object(,))
                        Dim formulaAsInteger = If(formula Is Nothing OrElse formula.GetType().IsArray, False, TypeOf formula Is Integer)

                        If formulaAsString IsNot Nothing Then
                            ' The leading apostrophe stores the result as literal text, so a value
                            ' such as "=A1" or "00123" is not reinterpreted.
                            rng.Formula2 = "'" & formulaAsString
                            result += 1
                        ElseIf formulaAsInteger AndAlso [Enum].IsDefined(GetType(xlError), formula) Then
                            ' An Integer that is an xlError member is written back as "#", the
                            ' member name and "!", not as the number.
                            rng.Formula2 = "#" & CType(formula, xlError).ToString & "!"
                            result += 1
                        ElseIf formulaAsObjectArray IsNot Nothing Then
                            For r = formulaAsObjectArray.GetLowerBound(0) To formulaAsObjectArray.GetUpperBound(0)
                                For c = formulaAsObjectArray.GetLowerBound(1) To formulaAsObjectArray.GetUpperBound(1)
                                    If TypeOf formulaAsObjectArray(r, c) Is String Then
                                        formulaAsObjectArray(r, c) = "'" & CStr(formulaAsObjectArray(r, c))
                                    ElseIf TypeOf formulaAsObjectArray(r, c) Is Integer AndAlso [Enum].IsDefined(GetType(xlError), formulaAsObjectArray(r, c)) Then
                                        formulaAsObjectArray(r, c) = "#" & CType(formulaAsObjectArray(r, c), xlError).ToString & "!"
                                    End If
                                Next
                            Next

                            ' Every element counts, including numbers left unchanged, so a 3×2
                            ' block adds 6.
                            result += formulaAsObjectArray.Length
                            rng.Formula2 = formulaAsObjectArray
                        Else
                            ' Any other value, such as a number or an Integer outside xlError, is
                            ' written back as it is.
                            rng.Formula2 = formula
                            result += 1
                        End If
                    Next

                Finally
                    CType(cellsWithFormulas, IExcelObject).Application.Calculation = previousCalculation
                    CType(cellsWithFormulas, IExcelObject).Application.AutoCorrect.AutoFillFormulasInLists = autoFill

                    If autoFilterDefinition IsNot Nothing Then EnableAutoFilter(target.Worksheet, autoFilterDefinition)
                End Try
            End If

            Return result
        End Function

    End Module

End Namespace
