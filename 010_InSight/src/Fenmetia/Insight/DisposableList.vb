Namespace Fenmetia.Insight

    ''' <summary>
    ''' A list that disposes the disposable items it holds when it is disposed.
    ''' </summary>
    Public Class DisposableList(Of T)
        Inherits List(Of T)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each disposable In Me.OfType(Of IDisposable)()
                disposable.Dispose()
            Next
            Clear()
        End Sub

    End Class

End Namespace
