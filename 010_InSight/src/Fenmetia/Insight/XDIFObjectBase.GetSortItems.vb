' Collects the sort items of the object's SQL query for a connection. A Nothing connection throws
' ArgumentNullException with the connection manager's message. An empty collection is returned
' when the provider does not support the query builder or no query is produced.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports ActiveQueryBuilder.Core
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight

	Public Module XDIFObjectBase_GetSortItems

		''' <summary>
		''' Returns the sort items of the query of the object
		''' </summary>
		<EditorBrowsable(EditorBrowsableState.Always)>
		<Extension()> Public Function GetSortItems(target As XDIFObjectBase, conn As Connection) As SortItemCollection
			If conn Is Nothing Then
				Throw New ArgumentNullException(NameOf(conn), ConnectionManager.InvalidErrorMessage)
			End If

			Dim sortItems As New SortItemCollection()
			If conn.DataProvider.SupportsQueryBuilder Then
				Dim query As SQLQuery = XDIFObjectBase_GetSQLQuery.GetSQLQuery(target, conn, Nothing, False)
				If query IsNot Nothing Then
					sortItems.AddRange(conn.GetDBModel().GetSortItemsFromCommandText(query))
				End If
			End If

			Return sortItems
		End Function

	End Module

End Namespace
