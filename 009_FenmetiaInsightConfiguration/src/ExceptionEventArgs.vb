' Carries an exception to event handlers, which may set Handled to report that they dealt with it.
Namespace Fenmetia.Insight.Configuration
Public NotInheritable Class ExceptionEventArgs
    Inherits EventArgs

    Public ReadOnly Property ErrorException As Exception

    Public Property Handled As Boolean

    Public Sub New(errorException As Exception)
        ' A null exception is rejected, so ErrorException is never Nothing.
        If errorException Is Nothing Then Throw New ArgumentNullException("errorException")
        Me._ErrorException = errorException
    End Sub

End Class
End Namespace
