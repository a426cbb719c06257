' Builds a query-builder SQLQuery for an object whose query can be edited. It loads the object's
' result query text once runtime parameters are applied, then tidies the query. It returns Nothing
' when editing is not possible or no query is created. Text left over after the last valid SELECT
' comes back through unUsedSql.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Module XDIFObjectBase_GetSQLQuery

	<Runtime.CompilerServices.Extension()> _
	<ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
	Public Function GetSQLQuery(target As XDIFObjectBase,
								conn As Connection,
								Optional ByRef unUsedSql As String = Nothing,
								Optional forRunAgainstServer As Boolean = False) As ActiveQueryBuilder.Core.SQLQuery

		Dim sql As ActiveQueryBuilder.Core.SQLQuery = Nothing

		If target.IsQueryEditPossible Then
			sql = ActiveQueryBuilderHelper.GetSQLQuery(conn)
		End If

		If sql IsNot Nothing Then
			' With no result text, the new query is returned untouched and unUsedSql keeps its
			' incoming value.
			If target.ResultQueryText IsNot Nothing Then

				Dim initialSQLText As String = target.ResultQueryText
				Dim newTextWithoutParams As String

				' forRunAgainstServer selects ResolveQueryText; otherwise GetValidSQL is used, and
				' both get the same runtime parameters.
				If forRunAgainstServer Then
					Dim p = ParameterCollection.CreateRuntimeParameters(target, conn)
					newTextWithoutParams = QueryExecuter.ResolveQueryText(conn.DataProvider, initialSQLText, p)

				Else
					Dim p = ParameterCollection.CreateRuntimeParameters(target, conn)
					newTextWithoutParams = QueryExecuter.GetValidSQL(conn.DataProvider, initialSQLText, p)

				End If

				unUsedSql = ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(sql, newTextWithoutParams, True)

				ActiveQueryBuilderHelper.TidySQL(sql, False, Nothing)

			End If
		End If

		Return sql

	End Function

End Module
End Namespace
