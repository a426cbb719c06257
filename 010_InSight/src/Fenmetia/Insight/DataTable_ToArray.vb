' Copies a DataTable's cell values into a zero-based Object(row, column) array, filling it row by
' row.
Namespace Fenmetia.Insight
Friend Module DataTable_ToArray

	<Runtime.CompilerServices.Extension()> _
	Public Function To2DArray(fillData As Data.DataTable) As Object(,)

		' For an empty table maxRows is -1, which gives a zero-row array and skips the loop.
		Dim maxRows As Integer = fillData.Rows.Count - 1
		Dim data(maxRows, fillData.Columns.Count - 1) As Object

		For rowIdx As Integer = 0 To maxRows
			Dim values = fillData.Rows(rowIdx).ItemArray
			For colIdx As Integer = 0 To values.Count - 1
				data(rowIdx, colIdx) = values(colIdx)
			Next
		Next

		Return data

	End Function

End Module
End Namespace
