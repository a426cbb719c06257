' Returns True only when the range's worksheet has an AutoFilter, the range intersects the
' filtered area, and at least one filter column is active.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IRange_IsAutoFilterOn

		<Extension()> Public Function IsAutoFilterOn(rng As IRange) As Boolean

			Dim autoFilter As IAutoFilter = rng.Worksheet.AutoFilter
			If autoFilter Is Nothing Then Return False

			If rng.Application.Intersect(rng, autoFilter.Range) Is Nothing Then Return False

			Dim hasFilter As Boolean = False
			For Each f As IFilter In autoFilter.Filters
				If f.On Then
					hasFilter = True
				End If
			Next

			Return hasFilter

		End Function

	End Module
End Namespace
