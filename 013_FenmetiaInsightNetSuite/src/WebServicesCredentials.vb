' Holds validated connection settings for the web service and hands out one Passport header built
' from them. The constructor rejects blank input and normalizes the stored values. The Passport
' property then asks SuiteTalkFactory.NewPassport for a header on first use and caches it. No
' member changes the fields after construction, so the cached header and the URL properties always
' reflect the values given at creation.
Imports Fenmetia.Insight.NetSuite.WebServices

Public NotInheritable Class WebServicesCredentials
    ''' <summary>
    ''' This path is appended to the base URL exactly as written. Because the constructor only trims
    ''' trailing whitespace, a base URL ending in "/" yields "//services" in FullWebServiceUrl.
    ''' </summary>
    Private Const WEBSERVICESVERSION As String = "/services/NetSuitePort_2020_1"

    Private _accountNo As String
    Private _userName As String
    Private _password As String
    Private _roleId As String
    Private _webserviceUrl As String
    Private _netSuiteUrl As String
    Private _passport As Fenmetia.Insight.NetSuite.WebServices.Passport
    ''' <summary>
    ''' Arguments are checked in parameter order, and the first null, empty or whitespace-only one
    ''' raises ArgumentNullException. This happens even when the value is an empty string rather
    ''' than null.
    ''' </summary>
    Public Sub New(webServiceUrl As String, netSuiteUrl As String, userName As String, password As String, accountNo As String, roleId As String)
        If String.IsNullOrWhiteSpace(webServiceUrl) Then
            Throw New ArgumentNullException("webServiceUrl", "webServiceUrl cannot be null or empty string")
        End If
        If String.IsNullOrWhiteSpace(netSuiteUrl) Then
            Throw New ArgumentNullException("netSuiteUrl", "netSuiteUrl cannot be null or empty string")
        End If
        If String.IsNullOrWhiteSpace(userName) Then
            Throw New ArgumentNullException("userName", "userName cannot be null or empty string")
        End If
        If String.IsNullOrWhiteSpace(password) Then
            Throw New ArgumentNullException("password", "password cannot be null or empty string")
        End If
        If String.IsNullOrWhiteSpace(accountNo) Then
            Throw New ArgumentNullException("accountNo", "accountNo cannot be null or empty string")
        End If
        If String.IsNullOrWhiteSpace(roleId) Then
            Throw New ArgumentNullException("roleId", "roleId cannot be null or empty string")
        End If
        ' Trailing whitespace is trimmed from the account, role and both URLs. The user name and
        ' password are stored exactly as given, trailing spaces included.
        _accountNo = accountNo.TrimEnd
        _webserviceUrl = webServiceUrl.TrimEnd
        _userName = userName
        _password = password
        _roleId = roleId.TrimEnd
        _netSuiteUrl = netSuiteUrl.TrimEnd
    End Sub

    Public ReadOnly Property Passport() As Fenmetia.Insight.NetSuite.WebServices.Passport
        Get
            ' The header is created on the first read and reused on every later read. Each caller
            ' therefore gets the same Passport instance.
            If _passport Is Nothing Then
                _passport = SuiteTalkFactory.NewPassport(_userName, _password, _accountNo, _roleId)
            End If
            Return _passport
        End Get
    End Property
    Public ReadOnly Property AccountNumber As String
        Get
            Return _accountNo
        End Get
    End Property
    Public ReadOnly Property WebServiceUrl() As String
        Get
            Return _webserviceUrl
        End Get
    End Property
    ''' <summary>
    ''' Combines the trimmed base URL with the fixed service path.
    ''' </summary>
    Public ReadOnly Property FullWebServiceUrl() As String
        Get
            Return _webserviceUrl & WEBSERVICESVERSION
        End Get
    End Property
    Public ReadOnly Property UserName As String
        Get
            Return _userName
        End Get
    End Property
    Public ReadOnly Property NetSuiteUrl As String
        Get
            Return _netSuiteUrl
        End Get
    End Property
    Public ReadOnly Property RoleId As String
        Get
            Return _roleId
        End Get
    End Property
End Class
