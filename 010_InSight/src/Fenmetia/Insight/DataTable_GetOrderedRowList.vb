' Copies the rows into a new list sorted by one column's value; the sort is stable, so rows with
' equal values keep their input order.
Namespace Fenmetia.Insight
Friend Module DataTable_GetOrderedRowList
	Public Function GetOrderedRowList(ByVal unorderedList As IEnumerable(Of DataRow), ByVal searchColumnIndex As Integer, ByVal descending As Boolean) As IList(Of DataRow)
		If descending Then
			Return New List(Of DataRow)(unorderedList.OrderByDescending(Function(item) item(searchColumnIndex)))
		Else
			Return New List(Of DataRow)(unorderedList.OrderBy(Function(item) item(searchColumnIndex)))
		End If

	End Function

End Module
End Namespace
