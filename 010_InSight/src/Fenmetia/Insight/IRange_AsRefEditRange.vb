' Collapses a range to its first cell when its first or last cell is merged, so a merged block
' behaves as one cell. Multi-area ranges are rebuilt by applying this per area and joining the
' results with Union.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_AsRefEditRange

	''' <summary>
	''' Returns a range that has merge cells working correctly.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()>
	Public Function AsRefEditRange(target As IRange) As IRange

		Dim returnRange As IRange = target

		If target IsNot Nothing Then
			Dim firstCell As IRange = target.Cells(1)

			If target.Areas.Count > 1 Then

				' Seeding with the first cell gives Union a starting range, and that cell already
				' lies in the first area.
				returnRange = firstCell
				For Each area In target.Areas
					returnRange = target.Application.Union(returnRange, area.AsRefEditRange)
				Next
			Else
				Dim lastCell = target.Cells(target.Count)
				Dim firstIsMerged As Boolean = firstCell.MergeCells
				Dim lastIsMerged As Boolean = lastCell.MergeCells

				' When both ends are merged, the range collapses only if they share one merge
				' area; two separate merged blocks keep the whole range.
				If firstIsMerged AndAlso lastIsMerged Then
					If firstCell.MergeArea.Address = lastCell.MergeArea.Address Then returnRange = firstCell
				ElseIf firstIsMerged OrElse lastIsMerged Then
					returnRange = firstCell
				End If
			End If
		End If

		Return returnRange

	End Function

End Module
End Namespace
