Namespace Fenmetia.Insight
    ''' <summary>
    ''' Writes informational trace lines under a fixed category (the add-in's namespace).
    ''' </summary>
    Friend Class TraceManager

        Private ReadOnly _source As TraceSource

        Public Sub New(name As String)
            _source = New TraceSource(name, SourceLevels.Information)
            ' The lines go where the add-in's other trace lines go (the log file once logging is on).
            _source.Listeners.Clear()
            _source.Listeners.AddRange(Trace.Listeners)
        End Sub

        Public Sub TraceInformation(message As String)
            Trace.WriteLine(message, _source.Name)
        End Sub

    End Class
End Namespace
