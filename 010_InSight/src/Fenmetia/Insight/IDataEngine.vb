Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight

    ''' <summary>
    ''' The engine that runs Insight requests (see <see cref="LocalDataEngine" />).
    ''' </summary>
    Public Interface IDataEngine

        Event CalculationComplete(ByVal sender As Object, ByVal e As EventArgs)
        Event ErrorOccured(ByVal sender As Object, ByVal e As ErrorEventArgs)

        ReadOnly Property IsBusy As Boolean
        ReadOnly Property IsCancellationRequested As Boolean

        Sub MonitorCalculation()
        Sub Cancel()
        Sub Reset()

        ''' <summary>
        ''' Table and value fetches each have two overloads, one without a timeout and one with a
        ''' timeout in milliseconds.
        ''' </summary>
        Function GetDataTable(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Data.DataTable
        Function GetDataTable(executeRequest As IExecuteRequest(Of XDIFObjectBase), millisecondsTimeout As Integer) As Data.DataTable
        Function GetValue(executeRequest As ExecuteFunctionRequest) As Object
        Function GetValue(executeRequest As ExecuteFunctionRequest, millisecondsTimeout As Integer) As Object
        ''' <summary>
        ''' The parameter is the covariant request interface, so a request for any XDIF object type
        ''' can be passed, and the result comes back as a task.
        ''' </summary>
        Function ExecuteQueryAsync(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Task(Of DataView)
        Function ExecuteFunctionAsync(executeRequest As ExecuteFunctionRequest) As Task(Of Object)
        ''' <summary>
        ''' Both statistics methods return counts keyed by string, one for the query cache and one
        ''' for the result cache.
        ''' </summary>
        Function GetQueryCacheStatistics() As IDictionary(Of String, Integer)
        Function GetResultCacheStatistics() As IDictionary(Of String, Integer)

    End Interface

End Namespace
