' Builds a detached row with the table's schema from itemArray; the row is not added to the table.
Namespace Fenmetia.Insight
Friend Module DataTable_NewRow
	Public Function NewRow(ByVal dataTable As Data.DataTable, ByVal itemArray() As Object) As DataRow
		Dim createdRow As DataRow = dataTable.NewRow()
		createdRow.ItemArray = itemArray
		Return createdRow
	End Function
End Module
End Namespace
