Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_TrySelect

	''' <summary>
	''' Selects a range as long as it is within the active worksheet.  Some Excel
	''' drivers don't like selecting cells on different sheets but still within the
	''' current workbook.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()>
	Public Sub TrySelect(range As IRange)

		' Sheets are matched by name. A range on another sheet is left unselected, and no error is
		' raised.
		If (range.Worksheet.Name = range.Application.ActiveSheet.Name) Then range.Select()

	End Sub

End Module
End Namespace
