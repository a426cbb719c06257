''' <summary>
''' Newtonsoft deserialization target for a token-issue JSON reply, with each attribute mapping a
''' camelCase key to a property. It carries app name, role id, token id and token secret, plus a
''' nested error object holding a code and message.
''' </summary>
Public Class IssueTokenResponse

    <Newtonsoft.Json.JsonProperty("error")>
    Public Property [Error]() As RequestError
    <Newtonsoft.Json.JsonProperty("appName")>
    Public Property AppName() As String
    <Newtonsoft.Json.JsonProperty("roleId")>
    Public Property RoleId() As Integer
    <Newtonsoft.Json.JsonProperty("tokenId")>
    Public Property TokenId() As String
    <Newtonsoft.Json.JsonProperty("tokenSecret")>
    Public Property TokenSecret() As String

    Public Class RequestError
        <Newtonsoft.Json.JsonProperty("code")>
        Public Property Code() As String
        <Newtonsoft.Json.JsonProperty("message")>
        Public Property Message() As String
    End Class
End Class
