' Builds a range on the same sheet by moving each edge separately. For example, B2:C3 with offsets
' -1, 0, 0, 1 gives B1:D3.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IRange_Offset

		<Extension()> Public Function Offset(range As IRange, topOffset As Integer, bottomOffset As Integer, leftOffset As Integer, rightOffset As Integer) As IRange

			Return range.Worksheet.Range(range.RowFirst + topOffset, range.RowLast + bottomOffset, range.ColumnFirst + leftOffset, range.ColumnLast + rightOffset)

		End Function

	End Module
End Namespace
