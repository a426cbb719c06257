Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration


Namespace Fenmetia.Insight
''' <summary>
'''     Configuration information needed to execute a Function.
''' </summary>
Public Class ExecuteFunctionRequest
	Inherits ExecuteRequest(Of [Function])

#Region "Lifecycle"

	''' <summary>
	'''     Creates a new <see cref="ExecuteFunctionRequest" /> instance.
	''' </summary>
	''' <param name="function"></param>
	''' <param name="arguments"></param>
	''' <param name="connection"></param>
	Public Sub New(ByVal [function] As [Function], ByVal arguments As IEnumerable(Of Interfaces.Excel.IArgument),
								 ByVal connection As Connection)
		' Priority defaults to Low when the caller gives none.
		Me.New([function], arguments, connection, QueryPriority.Low)
	End Sub

	''' <summary>
	'''     Main method for constructing an <see cref="ExecuteFunctionRequest" />. This method results in a runtime XDIF
	'''     definition based on the arguments.
	''' </summary>
	Public Sub New(ByVal [function] As [Function], ByVal arguments As IEnumerable(Of Interfaces.Excel.IArgument),
								 ByVal connection As Connection, ByVal priority As QueryPriority)
		MyBase.New([function], arguments, connection)

		' Ensure cache policy reflects a "refresh everything" operation.
		If CachePolicy.Timestamp < RefreshTracker.RefreshStartTime Then
			CachePolicy.Timestamp = RefreshTracker.RefreshStartTime
		End If

		ValidationOptions = ValidationOptions Xor RequestValidationOptions.RequiredParameters
		Me.Priority = priority
	End Sub

#End Region

#Region "Methods"

	Public ReadOnly Property ReturnItem As String
		Get
			Return _returnItem.Value
		End Get
	End Property

	Public ReadOnly Property ReturnIndex As Integer
		Get
			Return _returnIndex.Value
		End Get
	End Property

	''' <summary>
	''' Each is evaluated once, on first read. Later changes to the runtime parameters do not change
	''' a value already read.
	''' </summary>
	Private _returnItem As New Lazy(Of String)(AddressOf ResolveReturnItem)
	Private _returnIndex As New Lazy(Of Integer)(AddressOf ResolveReturnIndex)

	Private Function RemoveParameterPrefixes(ByVal target As String) As String
		If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
		' Strips both "@" and the provider's own prefix, so "@Region" and the provider-prefixed
		' form both match a parameter named "Region".
		Return target.Replace("@", "").Replace(Connection.DataProvider.ParameterPrefix, "")
	End Function

	''' <summary>
	''' Returns False, leaving userValue as passed, when the name is blank, no runtime parameter
	''' matches it (case-insensitive), or the matched parameter has no value.
	''' </summary>
	Private Function TryGetUserValue(ByVal paramName As String, ByRef userValue As String) As Boolean
		Dim result As Boolean = False
		If Not String.IsNullOrWhiteSpace(paramName) Then
			Dim returnResultParam As Parameter = RuntimeParameters _
				.Where(Function(p) RemoveParameterPrefixes(paramName).Equals(p.Name, StringComparison.OrdinalIgnoreCase)) _
				.FirstOrDefault
			If returnResultParam Is Nothing = False Then
				' User values are evaluated before they are read, so the value reflects the
				' current arguments.
				RuntimeParameters.EvaluateUserValues(Connection.DataProvider.ParameterPrefix, returnResultParam)
				If returnResultParam.UserValue Is Nothing = False AndAlso returnResultParam.UserValue.Value Is Nothing = False Then
					userValue = returnResultParam.UserValue.Value.ToString
					result = True
				End If
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Rewrites string parameters that name a column alias into "TableAlias".ColumnName. A bare
	''' alias is looked up on the FROM table. "Alias.Column" follows the table path when Alias is
	''' another table. If no path is found, the FROM table is used. If no column matches, the value
	''' is left as it was.
	''' </summary>
	Private Sub ResolveColumnAliases(ByVal model As DBModel, ByVal sql As String, ByVal parameters As IEnumerable(Of Parameter))
		Dim selectModelTable As DBTable = model.GetFromTableFromCommandText(sql)
		If selectModelTable Is Nothing = False Then
			For Each parameter In parameters.Where(Function(p) p.DataType = Interfaces.Excel.DataType.[String] AndAlso p.QueryValue Is Nothing = False AndAlso TypeOf p.QueryValue Is String)
				If parameter.QueryValue Is Nothing = False AndAlso TypeOf parameter.QueryValue Is String Then

					' Start out assuming we won't need table path to reach the approriate table.
					Dim tableParms As ICollection(Of DBTable) = New List(Of DBTable)({selectModelTable})
					Dim columnAlias As String = CStr(parameter.QueryValue)
					Dim valueParts As String() = CStr(parameter.QueryValue).Split(".", StringSearchOption.IgnoreCase)

					' Check for TableAlias.ColumnAlias pattern. In this case
					' we'll need to consult the path if TableAlias is not the model table (selectModelTable).
					If valueParts _
						.Where(Function(s) Not String.IsNullOrWhiteSpace(s)) _
						.HasAtLeast(2) Then
						' Quotes are trimmed so that "Customer"."Region" compares equal to the
						' plain aliases. Only the first two parts are used.
						Dim tableAlias As String = valueParts(0).Trim(""""c)
						columnAlias = valueParts(1).Trim(""""c)
						If tableAlias.Equals(selectModelTable.Alias, StringComparison.OrdinalIgnoreCase) = False Then
							Dim pathTableParms As ICollection(Of DBTable) = model _
								.GetTablePath(selectModelTable, sql, tableAlias, 0)
							If pathTableParms Is Nothing = False Then
								tableParms = pathTableParms
							End If
						End If
					End If
					' Now use the target table or the path to the target table to resolve 
					' the column alias.
					Dim columnParm As DBColumn = tableParms.Last.DBColumns _
						.GetColumnByAlias(columnAlias)
					If columnParm Is Nothing = False Then
						' The table alias is quoted, but the column name is used as it is.
						parameter.UserValue.Value = tableParms.Last.Alias.ApplyDoubleQuotes & "." & columnParm.Name
					End If
				End If
			Next
		End If
	End Sub

	''' <summary>
	'''     Resolves the item on which a return value, or scalar value, is found.
	''' </summary>
	''' <remarks>
	'''     If the runtime parameters hold a <seealso cref="Parameter" /> named
	'''     by the ReturnItem of XDIFObject, then the value
	'''     of that <seealso cref="Parameter" /> is returned. 
	'''     Otherwise, the ReturnItem of XDIFObject
	'''     is returned.
	''' </remarks>
	Protected Overridable Function ResolveReturnItem() As String
		Dim value As String = String.Empty

		' Get the item to which the return value applies.
		If TryGetUserValue(XDIFObject.ReturnItem, value) = False Then
			value = XDIFObject.ReturnItem
		End If

		Return value
	End Function

	''' <summary>
	'''     Resolves the index of the returnItem.
	''' </summary>
	''' <remarks>
	'''     If the runtime parameters hold a <seealso cref="Parameter" /> named
	'''     by the ReturnIndex of XDIFObject, then the value
	'''     of that <seealso cref="Parameter" /> is returned.
	'''     Otherwise, the ReturnIndex of XDIFObject
	'''     is returned.
	'''     If a value is not resolved, <c> - 1</c>
	'''     is returned.
	''' </remarks>
	Protected Overridable Function ResolveReturnIndex() As Integer
		Dim result As Integer
		Dim returnIndexString As String = String.Empty

		' Get the index of the item to which the return value applies.
		If TryGetUserValue(XDIFObject.ReturnIndex, returnIndexString) = False Then
			returnIndexString = XDIFObject.ReturnIndex
		End If

		' An empty or non-numeric value, from a parameter or from ReturnIndex itself, gives -1.
		If Int32.TryParse(returnIndexString, result) Then
			Return result
		Else
			Return -1
		End If
	End Function

	Protected Overrides Function ResolveRuntimeParameters() As ParameterCollection
		Dim result As ParameterCollection = MyBase.ResolveRuntimeParameters

		' Only string parameters whose user value is a String are reshaped into quoted
		' Table.Column form.
		For Each azqStringParam As Parameter In result.Where(Function(p) p.DataType = Interfaces.Excel.DataType.[String] AndAlso TypeOf p.UserValue.Value Is String)
			Dim userValue As String = CStr(azqStringParam.UserValue.Value)
			' Ensure that the double quotations are added around dbTableAlias.columnAlias
			' Find the length of the correct table prefix (ie AccountInformation).
			' We can't assume that the underlying model table is the table prefix (ie DateSpy, the underlying model table, may be the proper prefix) 
			Dim model As DBModel = Connection.GetDBModel
			Dim index As Integer = 0
			If model Is Nothing = False Then
				Dim candidateTableAlias = userValue.Trim(""""c)
				' Longest aliases are tried first, so the period search skips periods inside a
				' table alias. For example, with alias "Sales.Region" and value
				' "Sales.Region.Name", index is 12. The split gives "Sales.Region" and "Name".
				For Each uniqueAlias As String In model.DBTables _
					.Select(Function(dbt) dbt.Alias) _
					.OrderByDescending(Function(a) a.Length)
					If candidateTableAlias.StartsWith(uniqueAlias) Then
						index = uniqueAlias.Length
						Exit For
					End If
				Next
			End If

			Dim periodPosition As Integer = userValue.IndexOfX("."c, index, StringSearchOption.IgnoreCase)
			' A value with no period after the alias is left unchanged.
			If periodPosition > -1 Then
				Dim part1 As String = userValue.Substring(0, periodPosition)
				Dim part2 As String = userValue.Substring(periodPosition + 1)

				azqStringParam.UserValue.Value = String.Join(".", {part1, part2}.Select(
					Function(s)
						' A part is quoted only if it holds a character other than a letter,
						' digit, double quote or underscore. "Order Date" is quoted, but "Amount"
						' and "Order_Date" are not.
						If s.Any(Function(c) Char.IsLetterOrDigit(c) = False AndAlso c <> """" AndAlso c <> "_") Then
							Return s.ApplyDoubleQuotes()
						Else
							Return s
						End If
					End Function))
			End If
		Next

		Return result
	End Function

	Protected Overrides Function ResolveRuntimeQuery() As Query
		Dim result As Query = MyBase.ResolveRuntimeQuery
		' Only edit the query text if the Function is built using SQL code, not Custom code or a Dot.Net Class
		If XDIFObject.IsQueryEditPossible Then
			' Identify the columns that are being returned by the query (normally in the SELECT clause but not necessarily)
			Dim model As DBModel = Connection.GetDBModel
			If model Is Nothing = False Then
				' Loop through each text parameter and check if it contains a column alias defined in the SQL
				Dim columnAliasTextParameters As IEnumerable(Of Parameter)
				Dim resolvedParameters = RuntimeParameters.GetParametersUsedByQuery(result, Connection)
				columnAliasTextParameters = resolvedParameters.Where(Function(p) p.DataType = Interfaces.Excel.DataType.[String] AndAlso p.QueryValue Is Nothing = False AndAlso TypeOf p.QueryValue Is String)
				If columnAliasTextParameters.Any() Then
					' This resolved text is used only to find the FROM table and table paths.
					' Aliases must be rewritten before the text is resolved again below, so that
					' the rewritten values are the ones substituted.
					Dim runtimeQueryText As String = QueryExecuter.ResolveQueryText(Connection.DataProvider, result.QueryText.Text, RuntimeParameters, resolvedParameters)
					ResolveColumnAliases(model, runtimeQueryText, columnAliasTextParameters)
				End If
				result.QueryText.Text = QueryExecuter.ResolveQueryText(Connection.DataProvider, result.QueryText.Text, RuntimeParameters, resolvedParameters)

				' Set the datatype of the parameter to the datatype of the item that the parameter PrefetchItem is linked to.
				' Take care not to set conditional control parameters, which also have a PrefetchItem property.
				Dim selectItems = model.GetSelectItemsFromCommandText(result.QueryText.Text)
				SetSelectItems(selectItems)
				' Only Numeric and Unknown parameters are retyped. They are matched on
				' PrefetchItem, or on the name when PrefetchItem is Nothing. The comparison is
				' case-sensitive, and when several items match, the last one wins.
				For Each selectParameter In RuntimeParameters.Where(Function(p) {Interfaces.Excel.DataType.Numeric, Interfaces.Excel.DataType.Unknown}.Contains(p.DataType))
					' In a path situation, the main table of the Refresh may exist twice in the Select clause with different Table Paths -- first place for Table Path parameter
					For Each prefetchItem As SelectItem In selectItems
						If prefetchItem.ColumnAlias.Equals(If(selectParameter.PrefetchItem, selectParameter.Name)) Then
							selectParameter.SetDataType(prefetchItem.Column.DataType)
							' Marked unresolved so that its user value is evaluated again under
							' the new data type.
							selectParameter.HasResolvedUserValue = False
						End If
					Next
				Next

				Dim sortItems = model.GetSortItemsFromCommandText(result.QueryText.Text)

				' Or evaluates both sides, and the fields are rewritten if either collection has
				' items.
				If selectItems.Any Or sortItems.Any Then
					' In certain circumstances, Insight will need to add a column to the query in order to produce the desired result.
					result.QueryText.Text = ActiveQueryBuilderHelper.SetFields(result.QueryText.Text, Connection, selectItems, sortItems)
				End If
			End If
		End If

		Return result
	End Function

	''' <summary>
	'''     The name of the Function and the value of each argument are accounted for when determining the identity
	'''     of a cached result of the <seealso cref="ExecuteFunctionRequest" />.
	''' </summary>
	''' <param name="cacheKeyBuilder"></param>
	Protected Overrides Sub ResolveResultCacheKey(ByVal cacheKeyBuilder As CacheKeyBuilder)
		' Ensure that the commands are cached independently.
		cacheKeyBuilder.Append(XDIFObject.Name)

		' Arguments are appended in order, so the same values in a different order produce a
		' different key.
		For Each argument As Interfaces.Excel.IArgument In Arguments
			cacheKeyBuilder.Append(argument.Value)
		Next
	End Sub

#End Region

End Class
End Namespace
