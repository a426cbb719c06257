''' <summary>
''' Newtonsoft deserialization target for a token-info JSON reply, mapping camelCase keys to
''' properties. It carries company id and name, numeric entity and role ids, and role name, plus a
''' nested error object with code and message that is separate from the issue-token one.
''' </summary>
Public Class TokenInfoResponse

    <Newtonsoft.Json.JsonProperty("error")>
    Public Property [Error]() As RequestError
    <Newtonsoft.Json.JsonProperty("companyId")>
    Public Property CompanyId() As String
    <Newtonsoft.Json.JsonProperty("companyName")>
    Public Property CompanyName() As String
    <Newtonsoft.Json.JsonProperty("entityId")>
    Public Property EntityId() As Integer
    <Newtonsoft.Json.JsonProperty("roleId")>
    Public Property RoleId() As Integer
    <Newtonsoft.Json.JsonProperty("roleName")>
    Public Property RoleName() As String

    Public Class RequestError
        <Newtonsoft.Json.JsonProperty("code")>
        Public Property Code() As String
        <Newtonsoft.Json.JsonProperty("message")>
        Public Property Message() As String
    End Class
End Class
