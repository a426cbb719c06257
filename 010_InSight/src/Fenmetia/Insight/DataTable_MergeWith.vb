Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace Fenmetia.Insight
Public Module DataTable_MergeWith
	''' <summary>
	''' Reorders, adds or deletes DataTable1's rows according to DataTable2's order. 
	''' </summary>
	''' <param name="target">The DataTable to modify to match the src table</param>
	''' <param name="dataTable2">Rows from the DataTable will be added in the specified order</param>
	''' <param name="protectIndexes">RowIndexes that correspond to protected rows. Even if they would otherwise be modified/removed, they will be left unchanged.</param>
	''' <param name="searchColumnIndexes">The column indexes to compare values when evaluating matching row pairs.</param>
	''' <param name="originalColumnCount">The column count to compare against if searchColumnIndexes are exhausted.</param>
	<Extension()>
	Public Function MergeWith(ByVal target As Data.DataTable, ByVal dataTable2 As Data.DataTable, ByVal searchColumnIndexes As ICollection(Of Integer), ByVal originalColumnCount As Integer, ByVal protectIndexes As ICollection(Of Integer)) As MergeResult
		' Both steps change protectIndexes in place, so callers see shifted positions afterwards.
		If target Is Nothing Then Throw New ArgumentNullException("dataTable1")
		If dataTable2 Is Nothing Then Throw New ArgumentNullException("dataTable2")

		Dim sw As Stopwatch = Stopwatch.StartNew()

		Dim result As New MergeResult

		Dim originalDestRowCount As Integer = target.Rows.Count
		Dim nonEmptyDestRows As IEnumerable(Of DataRow) = getNonEmptyRows(target)
		' Counted before deletion; nonEmptyDestRows is lazy, so AddOrReplaceRowsInOrder later sees
		' only rows that survived deletion.
		Dim originalNonEmptyDestRowsCount As Integer = nonEmptyDestRows.Count()
		result.DeletedIndexes = DeleteRowsNotIn(target, dataTable2.Rows.Cast(Of DataRow)(), searchColumnIndexes, originalColumnCount, protectIndexes)
		result.InsertedIndexes = AddOrReplaceRowsInOrder(target, nonEmptyDestRows, dataTable2.Rows.Cast(Of DataRow)().ToList(), searchColumnIndexes, originalColumnCount, protectIndexes)

		'find 'replaced' rows
		Dim isAlsoInsertion As Boolean?
		' An index both deleted and inserted starts a replaced block running to the first index
		' not deleted, kept only if that index was also inserted. Deleted {2,3} and inserted {2,4}
		' mark 2 and 3 replaced.
		For i As Integer = 0 To result.MaxIndex

			If result.DeletedIndexes.Contains(i) AndAlso result.InsertedIndexes.Contains(i) Then
				'they both contain the index. If a contiguous block then include all of them
				'insertion and removal
				Dim boundaryIndex As Integer
				isAlsoInsertion = Nothing
				For boundaryIndex = i To result.MaxIndex
					If Not result.DeletedIndexes.Contains(boundaryIndex) Then
						isAlsoInsertion = result.InsertedIndexes.Contains(boundaryIndex)
						Exit For
					End If
				Next
				' When deletions reach MaxIndex the last index decides; such a block starting at 0
				' is counted replaced.
				If Not isAlsoInsertion.HasValue Then
					boundaryIndex = Math.Min(boundaryIndex, result.MaxIndex)
					isAlsoInsertion = result.DeletedIndexes.Contains(boundaryIndex) AndAlso result.InsertedIndexes.Contains(boundaryIndex)
					If i = 0 AndAlso Not isAlsoInsertion.Value Then
						For boundaryIndex = i To result.MaxIndex
							If Not (result.DeletedIndexes.Contains(boundaryIndex) AndAlso result.InsertedIndexes.Contains(boundaryIndex)) Then
								Exit For
							End If
						Next
						isAlsoInsertion = True
					End If
				End If
				If isAlsoInsertion.GetValueOrDefault() Then
					For block As Integer = i To boundaryIndex - 1
						result.ReplacedIndexes.Add(block)
					Next
					i = boundaryIndex

				ElseIf result.DeletedIndexes.Count < (originalNonEmptyDestRowsCount - 1) Then

					'no reason to add if loop went to rowCount -1 and then added for fromCount

				Else
					'everybody was either inserted or replaced
					result.ReplacedIndexes.Add(i)
					i = boundaryIndex

				End If
			End If

		Next
		' Each index ends up in only one of the three sets.
		result.InsertedIndexes.ExceptWith(result.ReplacedIndexes)
		result.DeletedIndexes.ExceptWith(result.ReplacedIndexes)

		Dim queryName As String = String.Empty
		' The target's name wins over the source's; a non-string value throws
		' InvalidCastException.
		If target.ExtendedProperties.ContainsKey("QueryName") Then
			queryName = DirectCast(target.ExtendedProperties("QueryName"), String)
		ElseIf dataTable2.ExtendedProperties.ContainsKey("QueryName") Then
			queryName = DirectCast(dataTable2.ExtendedProperties("QueryName"), String)
		End If

		sw.Stop()
		Dim elapsed = sw.Elapsed
		' Only named merges taking a second or more are logged; "0" rounds, so 1.6s shows as 2s.
		If elapsed.TotalSeconds >= 1 AndAlso Not String.IsNullOrWhiteSpace(queryName) Then
			Trace.WriteLine($"[{Thread.CurrentThread.ManagedThreadId} - DATATABLE {queryName}]: DataTables merged in {elapsed.TotalSeconds.ToString("0")}s: {result.InsertedIndexes.Count} rows added, {result.DeletedIndexes.Count} rows deleted, and {result.ReplacedIndexes.Count} rows replaced or unchanged.", "Verbose")
		End If

		Return result
	End Function
End Module
End Namespace
