' Returns the first row among those sharing the search columns with row, skipping ignoreRow. A
' non-exact search takes the first such row, while an exact one also compares every column.
Namespace Fenmetia.Insight
Friend Module DataTable_GetMatchingRow
	Public Function GetMatchingRow(ByVal row As DataRow, ByVal inRows As IEnumerable(Of DataRow), ByVal searchColumnIndexes As ICollection(Of Integer), ByVal exactMatch As Boolean, ByVal columnsToCompareForExactMatch As Integer, Optional ByVal ignoreRow As DataRow = Nothing) As DataRow

		Dim matchingRows As IEnumerable(Of DataRow) = GetMatchingRows(row, inRows, searchColumnIndexes)
		Dim resultRow As DataRow = Nothing
		If Not exactMatch Then
			resultRow = matchingRows.FirstOrDefault(Function(matchedRow) matchedRow IsNot ignoreRow)

		Else
			For Each potentialMatchingRow As DataRow In matchingRows
				Dim isMatchedRow As Boolean = (potentialMatchingRow IsNot ignoreRow)
				If isMatchedRow Then
					For index% = 0 To potentialMatchingRow.ItemArray.Length - 1
						' Values differ only when both Equals and their string forms disagree, so
						' 1 and "1" count as equal.
						If Not potentialMatchingRow(index).Equals(row(index)) AndAlso Not potentialMatchingRow(index).ToString().Equals(row(index).ToString()) Then
							' Past the first columnsToCompareForExactMatch columns, a DBNull on
							' either side is tolerated rather than breaking the match.
							If index < columnsToCompareForExactMatch OrElse ((TypeOf potentialMatchingRow(index) IsNot DBNull) AndAlso (TypeOf row(index) IsNot DBNull)) Then
								isMatchedRow = False
								Exit For
							End If
						End If
					Next
				End If
				If isMatchedRow Then
					resultRow = potentialMatchingRow
					Exit For
				End If
			Next
		End If

		Return resultRow
	End Function
End Module
End Namespace
