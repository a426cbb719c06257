Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Module XDIFObjectBase_GetSelectItems

	<Runtime.CompilerServices.Extension()> _
	<System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
	Public Function GetSelectItems(target As XDIFObjectBase, conn As Connection) As SelectItemCollection

		' Starts empty, and stays empty for providers without query builder support and for
		' targets that are not a List.
		Dim result = New SelectItemCollection

		If conn Is Nothing Then
			Throw New ArgumentNullException("conn", ConnectionManager.InvalidErrorMessage)

		ElseIf target Is Nothing Then
			Throw New ArgumentNullException("target")

		ElseIf conn.DataProvider.SupportsQueryBuilder = False Then
			Return result

		Else
			'Deal with updating SelectItems for the SQLQuery and for the NamedConfigurationNodeCollection, 
			'these are just to do with the SelectItem QueryItems which will be used for data-layer requests

			Dim sqlItems As SelectItemCollection = New SelectItemCollection
			' sqlItems stays empty when no query could be built, which sends a List down the
			' all-columns branch.
			Dim sql = XDIFObjectBase_GetSQLQuery.GetSQLQuery(target, conn)
			If sql IsNot Nothing Then
				sqlItems.AddRange(conn.GetDBModel.GetSelectItemsFromCommandText(sql))
			End If

			Dim list = TryCast(target, List)
			If list IsNot Nothing Then
				If Not sqlItems.Any Then
					'This handles if the columns are all skipped

					Dim dbColumns As New DBColumnCollection
					If list.ResultQuery IsNot Nothing AndAlso _
						   list.ResultQuery.UsedTables IsNot Nothing AndAlso _
						   list.ResultQuery.UsedTables.Any Then
						Dim dbModel = conn.GetDBModel
						For Each cfgTable In list.ResultQuery.UsedTables
							Dim dbTable = dbModel.DBTables(cfgTable.Name)
							If dbTable IsNot Nothing Then dbColumns.AddRange(dbTable.DBColumns, False)
						Next
					End If
					If list.Columns IsNot Nothing Then
						For Each colItem In list.Columns
							' Columns already taken from the database tables are matched by name
							' and not added twice.
							If Not dbColumns.Contains(colItem.Name) Then dbColumns.Add(New DBColumn(colItem))
						Next
					End If
					For Each dbCol In dbColumns
						result.Add(New SelectItem(dbCol))
					Next

				ElseIf list.ColumnInfos Is Nothing Then
					'If we have sqlItems but no ColumnInfos then pass it back as it is (no this shouldn't really every happen, but just in case).
					result = sqlItems

				Else
					'Go through the list columns (in design order) which includes the ColumnInfos columns and the DataObjectADO.Columns and add existing ones,
					'else add new ones.
					Dim usedOne As Boolean = False
					' The result follows List.Columns order; a column missing from the query
					' becomes a skipped placeholder so positions stay aligned.
					For Each colItem In list.Columns
						Dim existingSelectItem As SelectItem = sqlItems.GetByColumnAlias(colItem.DataField)
						If existingSelectItem Is Nothing Then
							'We add this because the List.Columns will not know if columns are skipped
							result.Add(SelectItem.GetSkippedSelectItem(colItem.HeaderText))
						Else
							usedOne = True
							' MergeColumn changes the item held in sqlItems, which is the same
							' object added to the result.
							existingSelectItem.MergeColumn(colItem)
							result.Add(existingSelectItem)

						End If
					Next

					'make sure we add all the Columns info selectitems which are not in there
					For Each colInfo In list.UIColumns
						' UI columns already placed are skipped, so each alias appears once; the
						' extra ones are added hidden.
						If result.GetByColumnAlias(colInfo.DataField) Is Nothing Then
							Dim baseSelect = sqlItems.GetByColumnAlias(colInfo.DataField)
							If baseSelect IsNot Nothing Then
								usedOne = True
								baseSelect.MergeColumn(colInfo)
								baseSelect.Visible = False
								result.Add(baseSelect)
							End If
						End If
					Next

					' Skipped placeholders alone do not count; at least one column must match the
					' query.
					If usedOne = False Then
						Throw New InsightException("None of the columns defined for " & DirectCast(target, List).DisplayName & " match any of the columns returned from the query.")
					End If
				End If
			End If
		End If
		Return result

	End Function

End Module
End Namespace
