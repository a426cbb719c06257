Namespace Fenmetia.Insight
    ''' <summary>
    ''' Query counters shown by CountersDialog; RefreshOptions and the refresh commands reset them.
    ''' </summary>
    Friend NotInheritable Class FunctionPerformance

        Private Shared _prefetchQueries As Integer
        Private Shared _prefetchSeconds As Double
        Private Shared _resultQueries As Integer
        Private Shared _resultSeconds As Double

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property TotalPrefetchQueries As Integer
            Get
                Return _prefetchQueries
            End Get
        End Property

        Friend Shared ReadOnly Property AveragePrefetchExecutionTime As Double
            Get
                Return If(_prefetchQueries = 0, 0, _prefetchSeconds / _prefetchQueries)
            End Get
        End Property

        Friend Shared ReadOnly Property TotalResultQueries As Integer
            Get
                Return _resultQueries
            End Get
        End Property

        Friend Shared ReadOnly Property AverageResultExecutionTime As Double
            Get
                Return If(_resultQueries = 0, 0, _resultSeconds / _resultQueries)
            End Get
        End Property

        Friend Shared Sub Reset()
            _prefetchQueries = 0
            _prefetchSeconds = 0
            _resultQueries = 0
            _resultSeconds = 0
        End Sub

    End Class

    ''' <summary>
    ''' Cache counters shown by CountersDialog: the data engine's result cache (function results),
    ''' as its statistics give them, once activated.
    ''' </summary>
    Friend NotInheritable Class CachePerformance

        Private Sub New()
        End Sub

        Private Shared Function ResultCacheStatistic(name As String) As Integer
            If Globals.DataEngine Is Nothing Then Return 0
            Dim value As Integer
            Globals.DataEngine.GetResultCacheStatistics().TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>Function calls answered from the result cache.</summary>
        Friend Shared ReadOnly Property TotalCacheHits As Integer
            Get
                Return ResultCacheStatistic("Hits")
            End Get
        End Property

        ''' <summary>Function calls the result cache could not answer.</summary>
        Friend Shared ReadOnly Property TotalCacheMisses As Integer
            Get
                Return ResultCacheStatistic("Misses")
            End Get
        End Property

        ''' <summary>The function results the cache holds.</summary>
        Friend Shared ReadOnly Property TotalCacheEntries As Integer
            Get
                Return ResultCacheStatistic("Item Count")
            End Get
        End Property

        ''' <summary>The rows of the query tables the engine holds.</summary>
        Friend Shared ReadOnly Property TotalCacheNodes As Integer
            Get
                Dim value As Integer
                If Globals.DataEngine IsNot Nothing Then Globals.DataEngine.GetQueryCacheStatistics().TryGetValue("Total Rows Returned from Queries", value)
                Return value
            End Get
        End Property

    End Class
End Namespace
