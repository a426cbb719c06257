Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight

Namespace Fenmetia.Insight
Public Module XDIFObjectBase_GetQueryBuilder
    ''' <summary>
    ''' This verion of GetQueryBuilder is the version to be used directly by classes like the QueryBuilderControl.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="conn"></param>
    ''' <param name="unUsedSql">receives the SQL which can't be modelled.</param>
    ''' <param name="forRunAgainstServer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.runtime.CompilerServices.Extension()> _
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)> _
    Public Function GetQueryBuilder(target As Configuration.XDIFObjectBase, conn As Connection, Optional ByRef unUsedSql As String = Nothing, Optional forRunAgainstServer As Boolean = True) As ActiveDatabaseSoftware.ActiveQueryBuilder.QueryBuilder
        ' The lock is held for the whole method, so finding a builder and loading SQL into it is
        ' serialised with other code that locks the same collection.
        SyncLock ActiveQueryBuilderHelper.QueryBuilders
            Dim querybldr As ActiveDatabaseSoftware.ActiveQueryBuilder.QueryBuilder = Nothing
            ' If query editing is not possible, Nothing is returned and unUsedSql is left
            ' unchanged.
            If target.IsQueryEditPossible Then
                'Try for already existing query builders.
                querybldr = ActiveQueryBuilderHelper.GetQueryBuilder(conn)
            End If

            'Create a query builder
            If querybldr IsNot Nothing AndAlso (target.ResultQueryText IsNot Nothing) Then
                Dim iSQL As String = target.ResultQueryText
                Dim iNewSQL As String
                ' For a server run, the SQL is resolved against runtime parameters. Otherwise it
                ' is only validated, using the target's stored parameters.
                If forRunAgainstServer Then
                    'Create runtime parameters for the sql
                    Dim params As ParameterCollection = ParameterCollection.CreateRuntimeParameters(target, conn)

                    'Mutate the SQL using the Resolver
                    iNewSQL = QueryExecuter.ResolveQueryText(conn.DataProvider, iSQL, params)
                Else
                    iNewSQL = QueryExecuter.GetValidSQL(conn.DataProvider, iSQL, New ParameterCollection(target, target.Parameters))
                End If
                ' The builder keeps the last valid SELECT statement; the text it cannot model goes
                ' back through unUsedSql.
                unUsedSql = ActiveQueryBuilderHelper.SetSQLToLastValidSelectStatement(querybldr, iNewSQL, True)
                ActiveQueryBuilderHelper.TidySQL(querybldr, False)
            End If
            Return querybldr
        End SyncLock
    End Function
End Module
End Namespace
