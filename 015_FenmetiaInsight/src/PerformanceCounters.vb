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
    ''' Cache counters shown by CountersDialog.
    ''' </summary>
    Friend NotInheritable Class CachePerformance

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property TotalCacheHits As Integer
        Friend Shared ReadOnly Property TotalCacheMisses As Integer

        ''' <summary>The data tables the data engine holds (CacheDiagnostics), once activated.</summary>
        Friend Shared ReadOnly Property TotalCacheEntries As Integer
            Get
                Return If(CacheDiagnostics.Instance Is Nothing, 0, CacheDiagnostics.Instance.DataTableCount)
            End Get
        End Property

        ''' <summary>The rows of those tables.</summary>
        Friend Shared ReadOnly Property TotalCacheNodes As Integer
            Get
                Return If(CacheDiagnostics.Instance Is Nothing, 0, CacheDiagnostics.Instance.DataRows)
            End Get
        End Property

    End Class
End Namespace
