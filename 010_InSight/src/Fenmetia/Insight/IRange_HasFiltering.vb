' True only when the sheet has AutoFilter on and the range overlaps the filter range; AndAlso
' skips reading AutoFilter otherwise.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Friend Module IRange_HasFiltering

	<System.Runtime.CompilerServices.Extension>
	Public Function HasFiltering(target As IRange) As Boolean

		Return target.Worksheet.AutoFilterMode AndAlso Intersects(target, target.Worksheet.AutoFilter.Range)

	End Function

End Module
End Namespace
