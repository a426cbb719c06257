' Adds up each row's height through 1-based Rows indexing; a range with zero rows gives 0.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_TotalRowHeight

	<System.Runtime.CompilerServices.Extension()>
	Public Function TotalRowHeight(range As IRange) As Double
		Dim total As Double
		For i As Integer = 1 To range.RowCount
			total += range.Rows(i).RowHeight
		Next
		Return total
	End Function

End Module
End Namespace
