''' <summary>
''' Holds an immutable set of NetSuite connection values: URLs, account and role, user login,
''' consumer key pair, token pair and any token error recorded when the credential was built. The
''' constructor rejects null, empty or whitespace input for eight of them and trims trailing
''' whitespace from three. The token id, token secret and token error are stored exactly as given
''' and may be Nothing. ThrowIfTokenError lets callers fail fast before they use the token.
''' </summary>
Public NotInheritable Class NetSuiteWebServiceCredential

#Region " PRIVATE MEMBERS "

    Private ReadOnly _SystemUrl As String
    Private ReadOnly _AccountNumber As String
    Private ReadOnly _WebServiceUrl As String
    Private ReadOnly _UserName As String
    Private ReadOnly _RoleId As String
    Private ReadOnly _Password As String
  Private ReadOnly _ConsumerKey As String
  Private ReadOnly _ConsumerSecret As String
  Private ReadOnly _TokenId As String
  Private ReadOnly _TokenSecret As String
  ''' <summary>
  ''' Non-empty text here marks a token-based authentication failure. Only ThrowIfTokenError reads
  ''' it.
  ''' </summary>
  Private ReadOnly _TokenError As String

#End Region

#Region " CONSTRUCTOR "

  ''' <summary>
  ''' Initializes a new instance of the <see cref="NetSuiteWebServiceCredential"/> class.
  ''' </summary>
  ''' <param name="webServiceUrl">The web service URL.</param>
  ''' <param name="systemUrl">The system URL.</param>
  ''' <param name="userName">Name of the user.</param>
  ''' <param name="password">The password.</param>
  ''' <param name="accountNumber">The account number.</param>
  ''' <param name="roleId">The role identifier.</param>
  ''' <param name="consumerKey">Consumer key.</param>
  ''' <param name="consumerSecret">Consumer secret.</param>
  ''' <param name="tokenId">The Id.</param>
  ''' <param name="tokenSecret">The secret.</param>
  ''' <exception cref="System.ArgumentNullException">
  ''' webServiceUrl
  ''' or
  ''' systemUrl
  ''' or
  ''' userName
  ''' or
  ''' password
  ''' or
  ''' accountNumber
  ''' or
  ''' roleId
  ''' or
  ''' consumerKey
  ''' or
  ''' consumerSecret
  ''' </exception>
  Public Sub New(webServiceUrl As String, systemUrl As String, userName As String, password As String, accountNumber As String, roleId As String,
                 consumerKey As String, consumerSecret As String, tokenId As String, tokenSecret As String, tokenError As String)
    ' ArgumentNullException is raised for empty and whitespace-only input as well as Nothing, and
    ' it names the parameter that failed.
    If String.IsNullOrWhiteSpace(webServiceUrl) Then Throw New ArgumentNullException("webServiceUrl")
    If String.IsNullOrWhiteSpace(systemUrl) Then Throw New ArgumentNullException("systemUrl")
    If String.IsNullOrWhiteSpace(userName) Then Throw New ArgumentNullException("userName")
    If String.IsNullOrWhiteSpace(password) Then Throw New ArgumentNullException("password")
    If String.IsNullOrWhiteSpace(accountNumber) Then Throw New ArgumentNullException("accountNumber")
    If String.IsNullOrWhiteSpace(roleId) Then Throw New ArgumentNullException("roleId")
    If String.IsNullOrWhiteSpace(consumerKey) Then Throw New ArgumentNullException("consumerKey")
    If String.IsNullOrWhiteSpace(consumerSecret) Then Throw New ArgumentNullException("consumerSecret")

    ' Only the account number, role id and system URL are trimmed, and only at the end. The web
    ' service URL and every other value are kept verbatim, so trailing spaces in them remain.
    _AccountNumber = accountNumber.TrimEnd
    _WebServiceUrl = webServiceUrl
    _UserName = userName
    _Password = password
    _RoleId = roleId.TrimEnd
    _SystemUrl = systemUrl.TrimEnd
    _ConsumerKey = consumerKey
    _ConsumerSecret = consumerSecret
    ' The token values are not validated, so Nothing is stored and passed on as it is.
    _TokenId = tokenId
    _TokenSecret = tokenSecret
    _TokenError = tokenError
  End Sub

#End Region

#Region " PROPERTIES "

  Public ReadOnly Property SystemUrl As String
    Get
      Return _SystemUrl
    End Get
  End Property

  Public ReadOnly Property AccountNumber As String
    Get
      Return _AccountNumber
    End Get
  End Property

  Public ReadOnly Property WebServiceUrl As String
    Get
      Return _WebServiceUrl
    End Get
  End Property

  Public ReadOnly Property UserName As String
    Get
      Return _UserName
    End Get
  End Property

  Public ReadOnly Property RoleId As String
    Get
      Return _RoleId
    End Get
  End Property

  Public ReadOnly Property Password As String
    Get
      Return _Password
    End Get
  End Property

  Public ReadOnly Property ConsumerKey As String
    Get
      Return _ConsumerKey
    End Get
  End Property

  Public ReadOnly Property ConsumerSecret As String
    Get
      Return _ConsumerSecret
    End Get
  End Property

  Public ReadOnly Property TokenId As String
    Get
      Return _TokenId
    End Get
  End Property

  Public ReadOnly Property TokenSecret As String
    Get
      Return _TokenSecret
    End Get
  End Property

  ''' <summary>
  ''' Private, so callers see the error text only through the exception that ThrowIfTokenError
  ''' raises.
  ''' </summary>
  Private ReadOnly Property TokenError As String
    Get
      Return _TokenError
    End Get
  End Property

#End Region

#Region " PUBLIC METHODS "

  Public Sub ThrowIfTokenError()
    ' Uses IsNullOrEmpty rather than IsNullOrWhiteSpace, so an error made only of whitespace still
    ' throws.
    If Not String.IsNullOrEmpty(TokenError) Then
      ' The message embeds the stored error text and the role id, so the role lacking the
      ' permission can be identified.
      Throw New InvalidOperationException($"Unable to connect to NetSuite, Token-Based Authentication failed.

                  {TokenError}

                  Please ensure 'Token-Based Authentication' is enabled in your NetSuite account and have the 'User Access Tokens' permission on your NetSuite role (Role ID - {RoleId}). For more information please refer to SuiteAnswers: 82078, 82075 or contact your NetSuite Administrator.")
    End If
  End Sub

#End Region

End Class
