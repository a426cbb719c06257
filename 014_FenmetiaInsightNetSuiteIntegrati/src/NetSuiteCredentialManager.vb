' Builds NetSuite web-service credentials from a Connection's user name, decrypted password and
' named parameters, and exposes the most recently constructed manager through the shared Current
' property. The constructor rejects a Nothing connection, reads the credentials once, then
' publishes itself to Current, so Current is Nothing until an instance is created and each new
' instance replaces the previous one.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.NetSuite

Public Class NetSuiteCredentialManager
    Public Property WebServicesCredentials As NetSuiteWebServiceCredential

    Public Sub New(connection As Connection)

        If connection Is Nothing Then
            Throw New ArgumentNullException(NameOf(connection))
        End If

        Me.WebServicesCredentials = GetWebServicesCredentials(connection)
        ' Assigned only after the credentials are read, so an exception while reading them leaves
        ' Current on the earlier instance.
        _Current = Me
    End Sub

    Private Function GetWebServicesCredentials(connection As Connection) As NetSuiteWebServiceCredential
        ' When an entry is not a Parameter, TryCast gives Nothing and ?. skips the rest of the
        ' chain, so the setting is Nothing; a parameter with no value (the token before one is
        ' issued) reads as "".
        Dim NetSuiteWebServiceUrl = TryCast(connection.Parameters("NetSuiteWebServiceUrl"), Parameter)?.UserValue.ToString()
        Dim NetSuiteUrl = TryCast(connection.Parameters("NetSuiteUrl"), Parameter)?.UserValue.ToString()
        Dim UserName As String = connection.UserName
        Dim Password As String = connection.DecryptedPassword
        Dim AccountNo As String = TryCast(connection.Parameters("NetSuiteAccountNo"), Parameter)?.UserValue.ToString()
        Dim RoleId As String = TryCast(connection.Parameters("NetSuiteRoleId"), Parameter)?.UserValue.ToString()
        Dim ApplicationId As String = TryCast(connection.Parameters("NetSuiteConsumerKey"), Parameter)?.UserValue.ToString()
        Dim ApplicationKey As String = TryCast(connection.Parameters("NetSuiteConsumerSecret"), Parameter)?.UserValue.ToString()
        Dim TokenId As String = TryCast(connection.Parameters("NetSuiteTokenId"), Parameter)?.UserValue.ToString()
        Dim TokenSecret As String = TryCast(connection.Parameters("NetSuiteTokenSecret"), Parameter)?.UserValue.ToString()
        Dim TokenError As String = TryCast(connection.Parameters("NetSuiteTokenError"), Parameter)?.UserValue.ToString()
        ' Arguments are positional, so their order must match the credential constructor's
        ' parameters; the consumer key and secret are passed as ApplicationId and ApplicationKey.
        Return New NetSuiteWebServiceCredential(NetSuiteWebServiceUrl, NetSuiteUrl, UserName, Password, AccountNo, RoleId, ApplicationId, ApplicationKey, TokenId, TokenSecret, TokenError)
    End Function
    Private Shared _Current As NetSuiteCredentialManager
    Public Shared ReadOnly Property Current As NetSuiteCredentialManager
        Get
            Return _Current
        End Get
    End Property
End Class
