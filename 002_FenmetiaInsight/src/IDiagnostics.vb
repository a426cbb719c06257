Namespace Configuration

    ''' <summary>
    ''' A part of the add-in that reports counters (cache sizes, hits) for the diagnostics view.
    ''' </summary>
    Public Interface IDiagnostics
        Function GetStatistics() As IDictionary(Of String, Integer)
    End Interface

End Namespace
