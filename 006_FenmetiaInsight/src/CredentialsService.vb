Imports Fenmetia.Insight.Configuration

''' <summary>
''' Holds no state of its own. Every call forwards to the shared cache that CredentialsPrompt
''' assigns during its load.
''' </summary>
Public Class CredentialsService : Inherits MarshalByRefObject : Implements ICredentialsService

    Public Shared Property CredentialsCache As ICredentialsCache

    ''' <summary>
    ''' The one-argument overload always passes True for prompt.
    ''' </summary>
    Public Function GetCredentials(connectionNo As Integer) As Credentials Implements Configuration.ICredentialsService.GetCredentials
        Return GetCredentials(connectionNo, True)
    End Function

    Public Function GetCredentials(connectionNo As Integer, prompt As Boolean) As Credentials Implements Configuration.ICredentialsService.GetCredentials
        Return CredentialsCache.GetCredentials(connectionNo, prompt)
    End Function

    Public Sub SetCredentials(connectionNo As Integer, credentials As Credentials) Implements Configuration.ICredentialsService.SetCredentials
        CredentialsCache.SetCredentials(connectionNo, credentials)
    End Sub

    Public Sub SetConnectionFilePath(path As String) Implements ICredentialsService.SetConnectionFilePath
        CredentialsCache.SetConnectionFilePath(path)
    End Sub
End Class
