Imports Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight
Public Module IRange_HasNonBlankCells

	''' <summary>
	'''  Returns true if the range contains any formulas, values or notes.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()>
	Public Function HasNonBlankCells(target As IRange) As Boolean

		Dim works As IWorksheet = CType(target.Worksheet, IWorksheet)
		' Limiting the search to the used range first keeps SpecialCells from scanning empty parts
		' of the sheet.
		Return target.Application.Intersect(target.Worksheet.UsedRange, target).GetNonBlankCells() IsNot Nothing

	End Function

End Module
End Namespace
