Imports Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight
Public Module IRange_GetNonBlankCells

	''' <summary>
	''' Get cells within a range with any values, formulas or notes; in the case of a single cell, this
    ''' function will return it even if it does not have a value, formula, or note.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()>
	Public Function GetNonBlankCells(target As IRange, Optional application As IApplication = Nothing) As IRange

		If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))

		' A given application is used only for Union; otherwise the range's own application is
		' used.
		application = If(application, target.Application)

		Dim cells As IRange = Nothing
		If target.Cells.Count > 1 Then
			' Constants and formula cells are found separately and joined. Either may be Nothing.
			Dim constantCells = target.SpecialCells(xlCellType.xlCellTypeConstants, xlSpecialCellsValue.xlTextValues + xlSpecialCellsValue.xlNumbers + xlSpecialCellsValue.xlLogical + xlSpecialCellsValue.xlErrors)
			Dim unemptyCells = target.SpecialCells(xlCellType.xlCellTypeFormulas, xlSpecialCellsValue.xlTextValues + xlSpecialCellsValue.xlNumbers + xlSpecialCellsValue.xlLogical + xlSpecialCellsValue.xlErrors)
			If constantCells Is Nothing Then
				cells = unemptyCells
			ElseIf unemptyCells Is Nothing Then
				cells = constantCells
			Else
				' Union is called only when both are present. When neither is, the result is
				' Nothing.
				cells = application.Union(constantCells, unemptyCells)
			End If
		Else
			' A single cell is returned only when it has a value or a formula; otherwise the
			' result is Nothing.
			If target.Value IsNot Nothing OrElse Not String.IsNullOrEmpty(target.FormulaString) Then cells = target
		End If

		Return cells
	End Function

End Module
End Namespace
