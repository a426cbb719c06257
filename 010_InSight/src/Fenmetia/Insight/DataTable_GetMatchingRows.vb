' Lazily filters inRows to those the comparer built around row reports equal on the given columns;
' the filter reruns on each enumeration.
Namespace Fenmetia.Insight
Friend Module DataTable_GetMatchingRows
	Public Function GetMatchingRows(ByVal row As DataRow, ByVal inRows As IEnumerable(Of DataRow), ByVal searchColumnIndexes As ICollection(Of Integer)) As IEnumerable(Of DataRow)
		Dim equalityComparer As New IndexedRowEqualityComparer(searchColumnIndexes, row)
		Dim matchingRows As IEnumerable(Of DataRow) = inRows.Where(Function(item) equalityComparer.Equals(item))
		Return matchingRows
	End Function
End Module
End Namespace
