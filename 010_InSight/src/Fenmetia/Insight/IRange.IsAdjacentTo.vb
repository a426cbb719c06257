' Decides whether two ranges line up along a plane. Horizontally, their row spans must share at
' least one row; vertically, their column spans must share a column. A Nothing range gives False.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IRange_IsAdjacentTo

		<Extension()> Public Function IsAdjacentTo(target As IRange, range As IRange, objectType As Configuration.XDIFObjectType) As Boolean

			' Only Column maps to the vertical test; every other object type falls back to the
			' horizontal one.
			Return IsAdjacentTo(target, range, If(objectType = Configuration.XDIFObjectType.Column, Plane.Vertical, Plane.Horizontal))

		End Function

		''' <param name="range">An ajacent range</param>
		<Extension()> Public Function IsAdjacentTo(target As IRange, range As IRange, plane As Plane) As Boolean

			IsAdjacentTo = False
			If target IsNot Nothing And range IsNot Nothing Then
				Select Case plane
					Case plane.Horizontal
						' Rows 2–5 against 5–8 give True, while rows 2–4 against 5–8 give False
						' because 4 < 5.
						IsAdjacentTo = target.RowFirst <= range.RowLast AndAlso Not target.RowLast < range.RowFirst
					Case plane.Vertical
						IsAdjacentTo = target.ColumnFirst <= range.ColumnLast AndAlso Not target.ColumnLast < range.ColumnFirst
				End Select
			End If

		End Function
	End Module

End Namespace
