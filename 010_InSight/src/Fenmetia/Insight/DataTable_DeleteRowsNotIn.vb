' Deletes each unprotected, non-empty table row that has no exact match among the given rows, then
' trims unprotected all-DBNull rows from the top and bottom. It returns the deleted positions and
' decrements protectIndexes past each deletion so they keep naming the same rows.
Namespace Fenmetia.Insight
Friend Module DataTable_DeleteRowsNotIn
	Public Function DeleteRowsNotIn(ByVal datatable As Data.DataTable, ByVal rows As IEnumerable(Of DataRow), ByVal searchColumnIndexes As ICollection(Of Integer), ByVal columnsToCompare As Integer, ByVal protectIndexes As ICollection(Of Integer)) As ISet(Of Integer)
		Dim deleted As New HashSet(Of Integer)

		Dim searchIndexesComparer As New IndexedRowEqualityComparer(searchColumnIndexes)
		Dim lookupRows As New HashLookupCollection(Of DataRow)(rows, Function(r) searchIndexesComparer.GetHashCode(r))

		Dim deleteRow As DataRow

		' Scanning bottom-up means RemoveAt never shifts a row not yet visited.
		For index = datatable.Rows.Count - 1 To 0 Step -1
			If Not protectIndexes.Contains(index) Then
				If Not datatable.Rows(index).ItemArray.All(Function(value) TypeOf value Is DBNull) Then
					deleteRow = GetMatchingRow(datatable.Rows(index), lookupRows(searchIndexesComparer.GetHashCode(datatable.Rows(index))), searchColumnIndexes, True, columnsToCompare)
					If deleteRow Is Nothing Then
						deleted.Add(index)
						datatable.Rows.RemoveAt(index)
						' Protected positions at or above the removed index move down one.
						For paramIndex = protectIndexes.Count - 1 To 0 Step -1
							Dim protectIndex As Integer = protectIndexes.ElementAtOrDefault(paramIndex)
							If protectIndex >= index Then
								protectIndexes.Remove(protectIndex)
								protectIndexes.Add(protectIndex - 1)
							End If
						Next
					End If
				End If
			End If
		Next

		Dim gapEaterCount As Integer = 0
		' gapEaterCount maps the current row 0 back to its position before trimming; after two top
		' rows are removed, row 0 is checked as protected position 2.
		Do While datatable.Rows.Count > 0 AndAlso Not protectIndexes.Contains(gapEaterCount) AndAlso datatable.Rows(0).ItemArray.All(Function(value) TypeOf value Is DBNull)
			datatable.Rows.RemoveAt(0)
			AddFirstMissingNumber(deleted)
			gapEaterCount += 1
		Loop

		' The same offset translates the last row's index before checking protection.
		Do While datatable.Rows.Count > 0 AndAlso Not protectIndexes.Contains(datatable.Rows.Count - 1 + gapEaterCount) AndAlso datatable.Rows(datatable.Rows.Count - 1).ItemArray.All(Function(value) TypeOf value Is DBNull)
			datatable.Rows.RemoveAt(datatable.Rows.Count - 1)
			AddHighestMissingNumber(deleted, datatable.Rows.Count)
		Loop

		Return deleted
	End Function

End Module
End Namespace
