Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Request for a parameter lookup. The lookup value is kept out of its runtime parameters and
    ''' its query cache key, so bind items are cached by argument and not by value.
    ''' </summary>
    Public Class ExecuteLookupRequest
        Inherits ExecuteRequest(Of ParameterLookup)

        Public Sub New(lookup As ParameterLookup, arguments As IEnumerable(Of Interfaces.Excel.IArgument), connection As Configuration.Connection)
            MyBase.New(lookup, arguments, connection)
            Dim maxRecordsCount As Integer = 90
            ' On construction a zero, negative or above-90 timeout becomes 90. For example, 0
            ' gives 90, 30 stays 30 and 120 gives 90.
            If (MyBase.CommandTimeout <= 0) OrElse (MyBase.CommandTimeout > maxRecordsCount) Then MyBase.CommandTimeout = maxRecordsCount
            ValidationOptions = RequestValidationOptions.SupportedConnection
            Priority = QueryPriority.Medium
        End Sub

        Public Sub New(lookupRequest As ExecuteLookupRequest)
            Me.New(DirectCast(lookupRequest.XDIFObject, ParameterLookup), lookupRequest.Arguments, lookupRequest.Connection)
        End Sub

        Protected Overrides Function ResolveRuntimeQuery() As Query
            Dim baseQuery As Query = MyBase.XDIFObject.Query
            ' Returning Nothing here skips the base check, which would throw because the query or
            ' its text is missing.
            If baseQuery Is Nothing AndAlso MyBase.XDIFObject.ResolvedLookupTables(MyBase.RuntimeParameters, Connection).Any Then
                'Query is null when values table automatically builds sql queries against target tables. 
                Return Nothing
            Else
                Dim runtimeQuery As Query = MyBase.ResolveRuntimeQuery()
                If Connection.DataProvider.SupportsQueryBuilder Then
                    If (runtimeQuery?.QueryText IsNot Nothing) AndAlso MyBase.XDIFObject.IsQueryEditPossible Then
                        'Get unmatched parameters and add them to the runtime parameters to support binding to target tables or alternate query text
                        Dim runtimeLookupParameters As New ParameterCollection()
                        ' The parameters gathered here, plus their precedents, are the only ones
                        ' used to resolve the query text below.
                        runtimeLookupParameters.AddRange(MyBase.RuntimeParameters.GetParametersUsedByQuery(runtimeQuery, Connection), False)
                        runtimeLookupParameters.AddPrecedentParameters(MyBase.RuntimeParameters, Connection, False)
                        'Set new query text for parameter bindings from the lookup, but without clearing out filters or setting select fields. 
                        runtimeQuery.QueryText.Text = QueryExecuter.ResolveQueryText(Connection.DataProvider, runtimeQuery.QueryText.Text, runtimeLookupParameters)

                        'Now based on select/sort items add or tidy fields
                        Dim selectItems As SelectItemCollection = Me.SelectItems
                        ' Select items set through SetSelectItems take precedence over the
                        ' configured ones.
                        If selectItems Is Nothing Then selectItems = XDIFObjectBase_GetSelectItems.GetSelectItems(MyBase.XDIFObject, Connection)

                        Dim sortItems As SortItemCollection = XDIFObjectBase_GetSortItems.GetSortItems(MyBase.XDIFObject, Connection)

                        ' If either collection is Nothing, the sum is Nothing and the test fails.
                        ' For example, 2 select items and no sort collection go to TidySQL.
                        If selectItems?.Count + sortItems?.Count > 0 Then
                            runtimeQuery.QueryText.Text = ActiveQueryBuilderHelper.SetFields(runtimeQuery.QueryText.Text, Connection, selectItems, sortItems)
                        Else
                            runtimeQuery.QueryText.Text = ActiveQueryBuilderHelper.TidySQL(runtimeQuery.QueryText.Text, True, Connection)
                        End If
                    Else
                        'If we cant edit the query text leave as is for target tables. 
                    End If

                End If
                Return runtimeQuery
            End If
        End Function

        Protected Overrides Function ResolveRuntimeParameters() As ParameterCollection

            'LOOKUP BIND ITEMS ARE CACHED BY ARGUMENT NOT BY VALUE
            'When the lookup value changes the bind items will change even though the query and argument are unchanged.
            'That is why we exclude the lookup value from the query cache key
            'On loading the value the calculation will force the bind items to reload based on the new input value. So its not required as part of the 
            'bind items cache key. 

            'As it happens the lookup parameter is nearly always the one that triggers the queries for everything else so it makes perfect sense here.
            'Also therefore clear modified values for the lookup parameter
            Dim lookupArguments As List(Of Interfaces.Excel.IArgument) = Arguments.ToList()
            ' Validation runs against the original arguments, before the lookup value is cleared
            ' in the copy.
            MyBase.XDIFObject.Parameters.Validate(MyBase.Arguments)
            Dim lookupParentParameter As IParameter = MyBase.XDIFObject.GetParent(Of IParameter)()
            ' Argument positions are matched to the order of the visible parameters. A negative
            ' index leaves all arguments as they are.
            Dim parameterIndex As Integer = New ParameterCollection(MyBase.XDIFObject, MyBase.XDIFObject.VisibleParameters).IndexOf(lookupParentParameter.Name)
            If parameterIndex >= 0 Then
                Dim lookupValueArg As Interfaces.Excel.IArgument = lookupArguments.ElementAtOrDefault(parameterIndex)
                If lookupValueArg IsNot Nothing Then
                    ' The value is cleared on the result of Clone, and the list entry is replaced
                    ' by it. Only the local list is changed, not Arguments itself.
                    lookupValueArg = lookupValueArg.Clone()
                    lookupValueArg.Value = Nothing
                    lookupArguments(parameterIndex) = lookupValueArg
                End If
            End If
            Return ParameterCollection.CreateRuntimeParameters(MyBase.XDIFObject, Connection, lookupArguments, Nothing, False)
        End Function

        Protected Overrides Sub ResolveQueryCacheKey(cacheKeyBuilder As CacheKeyBuilder)
            'For populating additional lookup columns we can treat like any other dropdown so include all parameter values even if not in the query
            'However, for natural parameters changing from one to another with a clientfilter applying will cause problems if the result set is empty.
            'However, empty result sets do not work well as base tables (e.g. EXIOM_V2) depend on a valid base resultset so should throw an error, while missing ATTRs etc just work incorrectly!!!
            'Better to show the error in these cases. 

            'SO the existing behaviour is fine. 

            If MyBase.XDIFObject.ResultQueryText Is Nothing Then
                'Table or Nested EXIOM with clientfilter
                cacheKeyBuilder.Append(XDIFObject.Name)
                ' Returning here keeps parameter keys and query text out of the key, so every
                ' argument value shares one entry.
                Return
            End If

            'Append all runtime parameters except the lookup value parameter
            cacheKeyBuilder.Append(RuntimeParameters.GetQueryCacheKeys(MyBase.XDIFObject.Query, Connection).Union({MyBase.XDIFObject.Query.QueryText.Text})) 'To support additional dropdowns lookups
        End Sub

    End Class

End Namespace
