' Makes the target table follow the order of replaceRows. Each replacement row is looked up among
' the existing non-empty rows by a hash over the key columns. A matched row from another table
' replaces its original in place, and an unmatched one goes after the row placed before it. The
' table, nonEmptyRowsList and lookupRows change together, and the positions of new rows are
' returned and also push protectIndexes up.
Imports Fenmetia.Insight.Configuration.ICollection_AddRange
Imports Fenmetia.Insight.Configuration.IEnumerable_HasAtLeast

Namespace Fenmetia.Insight
Friend Module DataTable_AddOrReplaceRowsInOrder
	Public Function AddOrReplaceRowsInOrder(ByVal datatable As Data.DataTable, ByVal nonEmptyRows As IEnumerable(Of DataRow), ByVal replaceRows As List(Of DataRow), ByVal searchColumnIndexes As ICollection(Of Integer), ByVal columnsToCompare As Integer, ByVal protectIndexes As ICollection(Of Integer)) As ISet(Of Integer)
		Dim inserted As New HashSet(Of Integer)
		Dim nonEmptyRowsList As New List(Of DataRow)(nonEmptyRows)
		Dim previousInsertedRow As DataRow = Nothing
		Dim gapEaterCount As Integer = 0

		' Key columns are 0 to columnsToCompare-1 plus the search columns, so columnsToCompare 2
		' and search columns {1, 4} give {0, 1, 4}.
		Dim searchIndexes As New SortedSet(Of Integer)
		For index = 0 To columnsToCompare - 1
			'join on all columns, then also on specified search indexes
			searchIndexes.Add(index)
		Next
		AddRange(searchIndexes, searchColumnIndexes)
		Dim searchIndexesComparer = New IndexedRowEqualityComparer(searchIndexes)

		Dim lookupRows As New HashLookupCollection(Of DataRow)(nonEmptyRowsList, Function(r) searchIndexesComparer.GetHashCode(r))

		Dim replaceLookupRows As ILookup(Of Integer, DataRow) = Nothing
		Dim allReplaceAreUnique As Boolean = False
		Dim extraReplaceRows As New List(Of DataRow)
		' With unique keys, a table that already matches returns the empty set untouched: nothing
		' is unmatched, counts and column count are equal, and the values are the same in the same
		' order.
		Dim uniqueReplaceRowCount As Integer = replaceRows.Distinct(searchIndexesComparer).Count()
		If uniqueReplaceRowCount = replaceRows.Count Then
			allReplaceAreUnique = True
			extraReplaceRows.AddRange(replaceRows.Except(nonEmptyRowsList, searchIndexesComparer))
			If Not (extraReplaceRows.Any() OrElse (replaceRows.Count <> nonEmptyRowsList.Count) OrElse (replaceRows.Any() AndAlso datatable.Columns.Count <> replaceRows.First().ItemArray.Length) OrElse Not replaceRows.SequenceEqual(nonEmptyRowsList, DataRowComparer.Default)) Then
				'already identically ordered
				Return inserted
			End If

		Else
			replaceLookupRows = New HashLookupCollection(Of DataRow)(replaceRows, Function(r) searchIndexesComparer.GetHashCode(r))
			' lookups to handle duplicates.
		End If

		For Each replaceRow As DataRow In replaceRows
			Dim newIndex As Integer = 0
			Dim insertBefore As Integer = 0

			Dim originalRow As DataRow
			If extraReplaceRows.Contains(replaceRow) Then
				originalRow = Nothing
			Else
				' Exact matching is required unless this replacement position is protected, and
				' the row placed last is ignored so it is not matched twice.
				originalRow = GetMatchingRow(replaceRow, lookupRows(searchIndexesComparer.GetHashCode(replaceRow)), searchColumnIndexes, Not protectIndexes.Contains(replaceRows.IndexOf(replaceRow)), columnsToCompare, previousInsertedRow)
			End If

			Dim insertedRow As DataRow = NewRow(datatable, replaceRow.ItemArray)
			Dim shouldInsert As Boolean = False
			Dim isNewInsert As Boolean = False
			If IsEmpty(insertedRow) Then
				gapEaterCount += 1
			End If
			If originalRow IsNot Nothing Then
				If Not replaceRow.Table.Equals(insertedRow.Table) Then
					shouldInsert = True
					newIndex = nonEmptyRowsList.IndexOf(originalRow)
					insertBefore = newIndex
					' The insertion point moves past empty rows while GetEmptyRowIndexes, started
					' gapEaterCount rows earlier, yields enough of them to cover the distance
					' moved plus one plus gapEaterCount.
					Do While (insertBefore < datatable.Rows.Count) AndAlso (nonEmptyRowsList.Count < datatable.Rows.Count) AndAlso (HasAtLeast(GetEmptyRowIndexes(datatable, insertBefore - gapEaterCount), (insertBefore - newIndex) + 1 + gapEaterCount))
						insertBefore += 1
					Loop

					Dim replacementNeeded As Integer
					If allReplaceAreUnique Then
						replacementNeeded = 1
					Else
						replacementNeeded = GetMatchingRows(replaceRow, replaceLookupRows(searchIndexesComparer.GetHashCode(replaceRow)), searchIndexes).Count()
					End If
					Dim existingCount As Integer = GetMatchingRows(replaceRow, lookupRows(searchIndexesComparer.GetHashCode(replaceRow)), searchIndexes).Count()
					' The original goes only if at least as many existing rows share the key as
					' replacement rows do; with one existing and two replacement rows it stays and
					' the copy is added as new.
					If existingCount >= replacementNeeded Then
						' Out of the lookup first: its key is read from the row's values, which a
						' row removed from its table no longer has.
						lookupRows.Remove(originalRow)
						datatable.Rows.Remove(originalRow)
						nonEmptyRowsList.RemoveAt(newIndex)
					Else
						isNewInsert = True
					End If
					'update after, so that the next protected index is referred correctly
					previousInsertedRow = insertedRow
				Else
					'do not insert, already exists
					previousInsertedRow = originalRow
				End If

			Else
				shouldInsert = True
				isNewInsert = True
				' An unmatched row goes after the row placed before it, else after any row with
				' equal search columns; with neither, both indexes stay 0 and it goes first.
				Dim matchingPreviousInsertedRow As DataRow = previousInsertedRow
				If matchingPreviousInsertedRow Is Nothing Then
					matchingPreviousInsertedRow = GetMatchingRow(replaceRow, lookupRows(searchIndexesComparer.GetHashCode(replaceRow)), searchColumnIndexes, False, columnsToCompare, Nothing)
				End If

				If matchingPreviousInsertedRow IsNot Nothing Then 'find any row similar to the last row
					newIndex = nonEmptyRowsList.IndexOf(matchingPreviousInsertedRow) + 1
					insertBefore = datatable.Rows.IndexOf(matchingPreviousInsertedRow) + 1
				End If
			End If

			If shouldInsert Then
				If isNewInsert Then
					Do While inserted.Contains(insertBefore)
						insertBefore += 1
					Loop
					inserted.Add(insertBefore)
					' Protected positions at or past the insertion point move up one so they still
					' name the same rows.
					For index% = protectIndexes.Count - 1 To 0 Step -1
						Dim protectIndex As Integer = protectIndexes.ElementAtOrDefault(index)
						If protectIndex >= insertBefore Then
							protectIndexes.Remove(protectIndex)
							protectIndexes.Add(protectIndex + 1)
						End If
					Next
				End If
				datatable.Rows.InsertAt(insertedRow, insertBefore)

				' Keeping the list and lookup in step lets later replacement rows match and anchor
				' on this row.
				nonEmptyRowsList.Insert(newIndex, insertedRow)
				lookupRows.Add(insertedRow)

			End If
		Next
		Return inserted
	End Function
End Module
End Namespace
