''' <summary>
''' Plain holder for the account, address, consumer credentials and token credentials of a
''' token-info request.
''' </summary>
Public Class TokenInfoRequest
    Public Property Account() As String
    Public Property Address() As String
    Public Property ConsumerKey() As String
    Public Property ConsumerSecret() As String
    Public Property TokenId() As String
    Public Property TokenSecret() As String
End Class
