Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
''' <summary>
'''     Configuration information needed to execute a <see cref="List" />.
''' </summary>
Public Class ExecuteListRequest
	Inherits ExecuteRequest(Of List)

#Region "Lifecycle"

	''' <summary>
	'''     Creates a new <see cref="ExecuteListRequest" /> instance.
	''' </summary>
	''' <param name="list">Identifies the list to execute.</param>
	''' <param name="arguments">The evaluations of the arguments of the ListItem.</param>
	''' <param name="connection">Identifies the connection on which to execute the request.</param>
	Public Sub New(ByVal list As List, ByVal arguments As IEnumerable(Of Interfaces.Excel.IArgument),
								 ByVal connection As Connection,
								 ByVal selectItems As SelectItemCollection,
								 ByVal sortItems As SortItemCollection,
								 ByVal filterItems As FilterItemCollection)
		' No options means the select mode is Normal.
		Me.New(list, arguments, connection, selectItems, sortItems, filterItems, Nothing)
	End Sub

	''' <summary>
	'''     Creates a new <see cref="ExecuteListRequest" /> instance.
	''' </summary>
	''' <param name="list">Identifies the list to execute.</param>
	''' <param name="arguments">The evaluations of the arguments of the ListItem.</param>
	''' <param name="connection">Identifies the connection on which to execute the request.</param>
	Public Sub New(ByVal list As List, ByVal arguments As IEnumerable(Of Interfaces.Excel.IArgument),
								 ByVal connection As Connection,
								 ByVal selectItems As SelectItemCollection,
								 ByVal sortItems As SortItemCollection,
								 ByVal filterItems As FilterItemCollection,
								 ByVal options As ArgumentsDialogOptions)
		' The base constructor takes the select items. Sort items, filter items and options are
		' kept here and are set only by the constructors.
		MyBase.New(list, arguments, connection, selectItems)
		_SortItems = sortItems
		_FilterItems = filterItems
		_Options = options
	End Sub

	''' <summary>
	''' The new request shares the same select, sort and filter collections as the source; nothing
	''' is copied.
	''' </summary>
	Public Sub New(ByVal listRequest As ExecuteListRequest)
		Me.New(listRequest.XDIFObject, listRequest.Arguments, listRequest.Connection, listRequest.SelectItems, listRequest.SortItems, listRequest.FilterItems, listRequest.Options)
	End Sub

#End Region

#Region "Properties"

	Public ReadOnly Property FilterItems As FilterItemCollection
		Get
			Return _FilterItems
		End Get
	End Property

	Public ReadOnly Property SortItems As SortItemCollection
		Get
			Return _SortItems
		End Get
	End Property

	Public ReadOnly Property Options As ArgumentsDialogOptions
		Get
			Return _Options
		End Get
	End Property

#End Region

#Region "Methods"

	Private Function GetSelectMode() As ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode
		If Options IsNot Nothing Then
			If Options.DistinctValues.GetValueOrDefault Then
				Return ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.Distinct
			ElseIf Regex.IsMatch(XDIFObject.Query.QueryText.Text, "SELECT\s+DISTINCT", RegexOptions.IgnoreCase) Then
				Return ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.SelectDistinct
			Else
				Return ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.Normal
			End If
		Else
			Return ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.Normal
		End If
	End Function

	''' <summary>
	''' The query is rewritten only when the provider supports the query builder and there is query
	''' text.
	''' </summary>
	Protected Overrides Function ResolveRuntimeQuery() As Query
		Dim result As Query = MyBase.ResolveRuntimeQuery
		If Connection.DataProvider.SupportsQueryBuilder AndAlso result?.QueryText IsNot Nothing Then
			result.QueryText.Text = QueryExecuter.ResolveQueryText(Connection.DataProvider, result.QueryText.Text, RuntimeParameters)
			If SelectItems IsNot Nothing AndAlso SelectItems.Count > 0 Then
				Dim selectMode As ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode
				' DistinctValues takes precedence and gives Distinct. Otherwise a query that
				' already says SELECT DISTINCT, checked after parameters are resolved, gives
				' SelectDistinct. In every other case the mode is Normal.
				If Options IsNot Nothing Then
					If Options.DistinctValues.GetValueOrDefault Then
						selectMode = ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.Distinct
					ElseIf Regex.IsMatch(result.QueryText.Text, "SELECT\s+DISTINCT", RegexOptions.IgnoreCase) Then
						selectMode = ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.SelectDistinct
					Else
						selectMode = ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.Normal
					End If
				Else
					selectMode = ActiveQueryBuilder.Core.QueryTransformer.QueryTransformerSelectMode.Normal
				End If
				result.QueryText.Text = ActiveQueryBuilderHelper.SetFields(result.QueryText.Text, Connection, SelectItems, SortItems, selectMode, FilterItems)
			ElseIf XDIFObject.IsQueryEditPossible Then
				result.QueryText.Text = ActiveQueryBuilderHelper.TidySQL(result.QueryText.Text, True, Connection)
			End If
		End If
		Return result
	End Function

	Protected Overrides Function ResolveRuntimeParameters() As ParameterCollection
		' Filter items are passed in so that the filters become part of the runtime parameters.
		Return ParameterCollection.CreateRuntimeParameters(XDIFObject,
																											 Connection,
																											 Arguments,
																											 FilterItems)
	End Function

	''' <summary>
	'''     Resolves the unique elements of the <see cref="List" /> query used to determine if a cached query result is still
	'''     valid.
	''' </summary>
	''' <param name="cacheKeyBuilder">
	'''     The object used for determining the caching of the <seealso cref="List" /> query.
	''' </param>
	Protected Overrides Sub ResolveQueryCacheKey(ByVal cacheKeyBuilder As CacheKeyBuilder)
		' Queries that are executed with different parameter values should be cached separately.
		' (Used to exclude QueryRow consts otherwise, but due to a timing bug, the QueryRow consts can sometimes
		' end up asynchronous.)
		cacheKeyBuilder.Append(RuntimeParameters.GetQueryCacheKeys(RuntimeQuery, Connection))
		' In certain circumstances, Insight will need to add a column to the query in order to produce the desired result.
		cacheKeyBuilder.Append(QueryExecuter.ResolveQueryText(Connection.DataProvider, RuntimeQuery.QueryText.Text, RuntimeParameters))
	End Sub

#End Region

#Region "Fields"

	Private _FilterItems As FilterItemCollection
	Private _SortItems As SortItemCollection
	Private _Options As ArgumentsDialogOptions

#End Region

End Class
End Namespace
