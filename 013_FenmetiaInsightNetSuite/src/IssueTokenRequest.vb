''' <summary>
''' Plain holder for six string values sent when asking for a token to be issued.
''' </summary>
Public Class IssueTokenRequest
    Public Property Account() As String
    Public Property Address() As String
    Public Property ConsumerKey() As String
    Public Property Email() As String
    Public Property Role() As String
    Public Property Signature() As String
End Class
