Imports System.Threading
Imports Fenmetia.Insight.Configuration

''' <summary>
''' Keeps the credentials of each connection for the session. A connection with none is prompted
''' for on the view's thread (the service calls come on other threads), and the call waits until
''' the prompt is answered; a cancelled prompt gives Nothing and nothing is kept.
''' </summary>
Public Class CredentialsCache
    Implements ICredentialsCache

    Private ReadOnly _view As ICredentialsView
    Private ReadOnly _credentials As New Dictionary(Of Integer, Credentials)
    ' One prompt at a time: the view shows a single connection.
    Private ReadOnly _promptLock As New Object

    Public Sub New(view As ICredentialsView)
        _view = view
    End Sub

    Public Function GetCredentials(connectionNo As Integer, prompt As Boolean) As Credentials Implements ICredentialsCache.GetCredentials
        SyncLock _credentials
            If _credentials.ContainsKey(connectionNo) Then Return _credentials(connectionNo)
        End SyncLock
        If Not prompt Then Return Nothing

        SyncLock _promptLock
            ' Another caller may have been prompted for the same connection meanwhile.
            SyncLock _credentials
                If _credentials.ContainsKey(connectionNo) Then Return _credentials(connectionNo)
            End SyncLock

            Invoke(Sub() _view.PromptForCredentials(connectionNo))
            Do While CBool(Invoke(Function() _view.IsShowing))
                Thread.Sleep(50)
            Loop

            Dim result As Credentials = CType(Invoke(Function() _view.Credentials), Credentials)
            If result IsNot Nothing Then SetCredentials(connectionNo, result)
            Return result
        End SyncLock
    End Function

    Public Sub SetCredentials(connectionNo As Integer, credentials As Credentials) Implements ICredentialsCache.SetCredentials
        SyncLock _credentials
            ' Nothing clears the connection's credentials (ConnectionManager.ClearCredentials).
            If credentials Is Nothing Then
                _credentials.Remove(connectionNo)
            Else
                _credentials(connectionNo) = credentials
            End If
        End SyncLock
    End Sub

    Public Sub SetConnectionFilePath(path As String) Implements ICredentialsCache.SetConnectionFilePath
        ' The licence checker reloads the file before its next start.
        HelperFunctions.ConnectionFilePath = path
        HelperFunctions.ReloadRequired = True
    End Sub

    Private Function Invoke(method As [Delegate]) As Object
        If _view.InvokeRequired Then Return _view.Invoke(method, Nothing)
        Return method.DynamicInvoke()
    End Function

End Class
