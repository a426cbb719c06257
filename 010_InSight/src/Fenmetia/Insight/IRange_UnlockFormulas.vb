' Replaces locked formulas in a range whose text contains any of the given names with their
' unlocked form, using RangeHelpers. The range is first trimmed to the sheet's actual used range.
' Matching cells are found by GetCellsToUnlock and rewritten one entry at a time. Calculation mode
' and formula autofill are switched off during the rewrite and restored afterwards. An active
' filter is cleared and handed back to the caller through filterToReapply; the rewritten ranges
' are returned.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Drawing

Namespace Fenmetia.Insight
Public Module IRange_UnlockFormulas

	<System.Runtime.CompilerServices.Extension()>
	Friend Function GetCellsToUnlock(target As IRange, ByVal formulaNames As IEnumerable(Of String)) As ICollection(Of IRange)

		Dim cells As New List(Of IRange)

		For Each a In target.Areas
			Dim formulas = a.ToArrayFormulas
			Dim formulaCells As New List(Of Point)

			' Array indices are shifted by one so each Point holds a 1-based row in X and column
			' in Y, matching a.Cells(row, column).
			For rowIndex As Integer = 0 To formulas.GetLength(0) - 1
				For colIndex As Integer = 0 To formulas.GetLength(1) - 1
					Dim formula As String = Convert.ToString(formulas(rowIndex, colIndex))
					If RangeHelpers.IsLockedFormula(formula) AndAlso formulaNames.Any(Function(fn) formula.Contains(fn, StringComparison.OrdinalIgnoreCase)) Then
						Call formulaCells.Add(New Point(rowIndex + 1, colIndex + 1))
					End If
				Next
			Next

			' If every cell in the area matches, the whole area is added as one entry. In a 2x3
			' area, 6 matches give one range, while 2 matches give two single cells.
			If formulaCells.Count = (formulas.GetLength(0) * formulas.GetLength(1)) Then
				Call cells.Add(a)
			ElseIf formulaCells.Any Then
				For Each c In formulaCells
					Call cells.Add(a.Cells(c.X, c.Y))
				Next
			End If
		Next a

		Return cells
	End Function

	<System.Runtime.CompilerServices.Extension()>
	Public Function UnlockFormulas(target As IRange, formulaNames As IEnumerable(Of String), ByRef filterToReapply As AutoFilterInfo) As IList(Of IRange)

		Dim formulaRange = target.Application.Intersect(target.Worksheet.ActualUsedRange, target)

		DropFormulasHelper.ThrowIfErrorValues(formulaRange, "Unlocking", xlError.xlErrNA)

		Dim unlockedCells As New List(Of IRange)

		If formulaRange IsNot Nothing Then
			Dim cells As IRange = formulaRange.GetCellsWithFormulas(True)
			If cells IsNot Nothing Then
				' The user's settings are saved here so the Finally block can restore them even
				' when a write fails.
				Dim calculation = cells.Application.Calculation
				Dim autoFill = cells.Application.AutoCorrect.AutoFillFormulasInLists

				Try
					cells.Application.Calculation = CalculationMode.xlCalculationManual
					cells.Application.AutoCorrect.AutoFillFormulasInLists = False

					' The current filter is captured before ShowAllData clears it. filterToReapply
					' is left untouched when no filter is active.
					If cells.HasFiltering AndAlso target.Worksheet.FilterMode Then
						With target.Worksheet
							filterToReapply = .GetAutoFilter
							.ShowAllData()
						End With
					End If

					For Each c In cells.GetCellsToUnlock(formulaNames)
						Dim formulas = c.Formula2

						' A multi-cell entry returns its formulas as a 2D array; each element is
						' unlocked and the array is written back in a single assignment.
						If TypeOf formulas Is Object(,) Then
							Dim formulaArray = CType(formulas, Object(,))

							For rowIndex = formulaArray.GetLowerBound(0) To formulaArray.GetUpperBound(0)
								For columnIndex = formulaArray.GetLowerBound(1) To formulaArray.GetUpperBound(1)
									formulaArray(rowIndex, columnIndex) = RangeHelpers.UnlockFormula(Convert.ToString(formulaArray(rowIndex, columnIndex)))
								Next
							Next

							c.Formula2 = formulaArray
						Else
							c.Formula2 = RangeHelpers.UnlockFormula(c.FormulaString)
						End If

						Call unlockedCells.Add(c)
					Next

				Catch
					' On failure, these checks raise their own error if #REF! values or reference
					' errors are present; otherwise the original exception is rethrown.
					DropFormulasHelper.ThrowIfErrorValues(formulaRange, "Unlocking", xlError.xlErrRef)
					DropFormulasHelper.ThrowIfRefErrorsInFormulas(formulaRange, "Unlocking")
					Throw
				Finally
					cells.Application.Calculation = calculation
					cells.Application.AutoCorrect.AutoFillFormulasInLists = autoFill
				End Try
			End If
		End If

		Return unlockedCells
	End Function

End Module
End Namespace
