' Wraps a generated SuiteTalk SOAP client behind INetSuiteService, adding token-based
' authentication, a minimum timeout and retries for two specific SOAP fault codes. The constructor
' taking credentials points the client at the account's own host and attaches partner info and a
' cookie container. The parameterless constructor only sets TLS, the default timeout and the retry
' handler. Most SOAP methods run their call through the nested RetryHandler and build a token
' passport inside the retried delegate before invoking the client; GetDataCenterUrls builds none.
' Login and Logout take and release one process-wide semaphore, so callers must pair them. Token
' lookup and token issuing bypass SOAP and go through a short-lived HttpClient.
Imports System.Net
Imports System.Web.Services.Protocols
Imports System.Threading
Imports Polly
Imports Polly.Retry
Imports Fenmetia.Insight.NetSuite.WebServices
Imports Tasks = System.Threading.Tasks

Public Class NetSuiteWebService : Implements INetSuiteService

#Region " CONSTANTS "

    ''' <summary>
    ''' Timeout floor in seconds. GetMillisecondTimeout never returns less than this, so no caller
    ''' can make calls shorter than three minutes.
    ''' </summary>
    Private Const DefaultWebServicesTimeout As Integer = 180
    Private Const PartnerId As String = "YOUR_PARTNER_ID"

#End Region

#Region " SHARED "

    ''' <summary>
    ''' Shared by every instance in the process and has a single slot, so only one caller at a time
    ''' can be between Login and Logout. It is typed as Object, so Wait and Release are resolved at
    ''' run time.
    ''' </summary>
    Private Shared _syncHandle As Object = New SemaphoreSlim(1, 1)

#End Region

#Region " PRIVATE MEMBERS "

    ''' <summary>
    ''' One client is reused by every call on this instance. Its tokenPassport property is
    ''' reassigned before each attempt and stays set afterwards.
    ''' </summary>
    Private _service As NetSuiteService
    Private _webserviceCredentials As NetSuiteWebServiceCredential
    Private _retryHandler As RetryHandler

#End Region

#Region " PUBLIC CONSTRUCTORS "

    Public Sub New()
        ' ORs TLS 1.1 and 1.2 into the process-wide ServicePointManager setting and keeps whatever
        ' protocols were already enabled. This affects every connection in the process, not only
        ' this client.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' The client timeout is in milliseconds, so the default works out to 180000.
        _service = New NetSuiteService With {
            .Timeout = GetMillisecondDefaultTimeout()
        }

        ' The retry count comes from application settings. Zero means each call runs once with no
        ' retries.
        _retryHandler = New RetryHandler(AppSettingsHelpers.NetSuiteWebServiceRetryCount)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="NetSuiteWebService"/> class.
    ''' </summary>
    ''' <param name="webserviceCredentials">The webservice credentials.</param>
    Public Sub New(webserviceCredentials As NetSuiteWebServiceCredential)
        ' Chains to the parameterless constructor first, so TLS, the timeout and the retry handler
        ' exist before the URL and partner info are set on the client.
        Me.New()
        _webserviceCredentials = webserviceCredentials

        InitialiseAuthenticatedNetSuiteService(webserviceCredentials)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="NetSuiteWebService"/> class.
    ''' </summary>
    ''' <param name="webserviceCredentials">The webservice credentials.</param>
    ''' <param name="timeout">The timeout period (in seconds).</param>
    Public Sub New(webserviceCredentials As NetSuiteWebServiceCredential, timeout As Integer)
        Me.New(webserviceCredentials)
        ' Runs after the chained constructors, so it replaces the default timeout. Smaller
        ' requests are raised to 180 seconds: 60 gives 180000 ms, while 300 gives 300000 ms.
        _service.Timeout = GetMillisecondTimeout(timeout)
    End Sub

#End Region

#Region " PRIVATE METHODS "

    Private Sub InitialiseAuthenticatedNetSuiteService(webserviceCredentials As NetSuiteWebServiceCredential)
        Dim wsSettings = My.Settings         ' Get the URL's for specific NetSuite server 
        ' Only the path of the configured endpoint is used; the scheme and host come from the
        ' credential.
        Dim url = New Uri(wsSettings.Insight_NetSuite_Netsuite_WebServices_NetSuiteService)

        With _service
            .partnerInfo = New PartnerInfo With {
                .partnerId = PartnerId
            }
            ' Joins the credential's base URL and the path by plain concatenation. AbsolutePath
            ' begins with a slash, so a base URL ending in a slash produces a double slash.
            .Url = webserviceCredentials.WebServiceUrl & url.AbsolutePath
            ' Each instance gets its own cookie container, so session cookies are not shared
            ' between instances.
            .CookieContainer = New CookieContainer()
        End With
    End Sub

    Private Function GetMillisecondDefaultTimeout() As Integer
        Return GetMillisecondTimeout(DefaultWebServicesTimeout)
    End Function

    ''' <summary>
    ''' Returns the larger of the requested seconds and the default, converted to milliseconds.
    ''' </summary>
    Private Function GetMillisecondTimeout(userTimeout As Integer) As Integer
        Dim maxTimeout = DefaultWebServicesTimeout

        If userTimeout > maxTimeout Then
            maxTimeout = userTimeout
        End If

        ' TotalMilliseconds is a Double. Convert.ToInt32 rounds it and throws OverflowException
        ' above Int32.MaxValue milliseconds, roughly 24.8 days.
        Return Convert.ToInt32(TimeSpan.FromSeconds(maxTimeout).TotalMilliseconds)
    End Function

#End Region

#Region " PUBLIC METHODS "

    Public Sub Login() Implements INetSuiteService.Login
        ' Blocks until the shared slot is free. The slot stays held across every instance until
        ' Logout releases it.
        _syncHandle.Wait()
        ' Runs after the wait, so an exception here leaves the slot taken until Logout is called.
        _webserviceCredentials.ThrowIfTokenError()
    End Sub

    Public Sub Logout() Implements INetSuiteService.Logout
        ' Releases the slot taken by Login. Calling it with no matching Login would push the count
        ' above one, and SemaphoreSlim then throws SemaphoreFullException.
        _syncHandle.Release()
    End Sub

    Public Function Add(record As Record) As WriteResponse Implements INetSuiteService.Add
        Return _retryHandler.Execute(Function()
                                         ' The passport is created inside the retried delegate, so
                                         ' every attempt, retries included, assigns a newly built
                                         ' passport instead of reusing the one from the failed
                                         ' attempt. The other token-authenticated methods below
                                         ' follow the same pattern.
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                    _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.add(record)
                                     End Function)
    End Function

    Public Function AddList(records() As Record) As WriteResponseList Implements INetSuiteService.AddList
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                    _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.addList(records)
                                     End Function)
    End Function

    Public Function DeleteList(baseRefs() As BaseRef, deletionReason As DeletionReason) As WriteResponseList Implements INetSuiteService.DeleteList
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                    _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.deleteList(baseRefs, deletionReason)
                                     End Function)
    End Function

    Public Function UpdateList(records() As Record) As WriteResponseList Implements INetSuiteService.UpdateList
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                    _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.updateList(records)
                                     End Function)
    End Function

    Public Function GetAll(record As GetAllRecord) As GetAllResult Implements INetSuiteService.GetAll
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                      _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.getAll(record)
                                     End Function)
    End Function

    Public Function [Search](searchRecord As SearchRecord) As SearchResult Implements INetSuiteService.Search
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                    _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.search(searchRecord)
                                     End Function)
    End Function

    Public Function Update(record As Record) As WriteResponse Implements INetSuiteService.Update
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                      _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.update(record)
                                     End Function)
    End Function

    Public Function [Get](baseRef As BaseRef) As ReadResponse Implements INetSuiteService.Get
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                      _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.get(baseRef)
                                     End Function)
    End Function

    Public Function GetList(baserefs() As BaseRef) As ReadResponseList Implements INetSuiteService.GetList
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                      _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.getList(baserefs)
                                     End Function)
    End Function

    Public Function GetCustomizationId(customizationType As CustomizationType, includeInactives As Boolean) As GetCustomizationIdResult Implements INetSuiteService.GetCustomizationId
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                      _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.getCustomizationId(customizationType, includeInactives)
                                     End Function)
    End Function

    Public Function GetDataCenterUrls(account As String) As GetDataCenterUrlsResult Implements INetSuiteService.GetDataCenterUrls
        Return _retryHandler.Execute(Function()
                                         ' No passport is assigned here, so the call goes out with
                                         ' whatever passport, if any, an earlier call left on the
                                         ' client.
                                         Return _service.getDataCenterUrls(account)
                                     End Function)
    End Function

    Public Function SearchMoreWithId(searchId As String, pageIndex As Integer) As SearchResult Implements INetSuiteService.SearchMoreWithId
        Return _retryHandler.Execute(Function()
                                         _service.tokenPassport = SuiteTalkFactory.NewTokenPassport(_webserviceCredentials.TokenId, _webserviceCredentials.TokenSecret,
                                                                                                      _webserviceCredentials.AccountNumber, _webserviceCredentials.ConsumerKey, _webserviceCredentials.ConsumerSecret)

                                         Return _service.searchMoreWithId(searchId, pageIndex)
                                     End Function)
    End Function

    Public Function GetTokenInfo() As TokenInfoResponse Implements INetSuiteService.GetTokenInfo
        ' The HttpClient lives only for this call and is disposed once the result has been read.
        Using HttpClient As New Net.Http.HttpClient()

        Dim TokenInfoTask As Tasks.Task(Of TokenInfoResponse) = HttpClient.SendTokenInfoRequestAsync(New TokenInfoRequest() With {.Address = _webserviceCredentials.WebServiceUrl,
        .Account = _webserviceCredentials.AccountNumber,
        .ConsumerKey = _webserviceCredentials.ConsumerKey,
        .ConsumerSecret = _webserviceCredentials.ConsumerSecret,
        .TokenId = _webserviceCredentials.TokenId,
        .TokenSecret = _webserviceCredentials.TokenSecret}, CancellationToken.None)

        ' Blocks synchronously on the task. A failed request surfaces as an AggregateException
        ' wrapping the original error.
        Return TokenInfoTask.Result
        End Using
    End Function

    ''' <summary>
    ''' Issue a Token giving a Consumer permissions to access your NetSuite account through the Token.
    ''' </summary>
    ''' <returns>Information about the Token that was issued.</returns>
    Public Function IssueToken() As IssueTokenResponse Implements INetSuiteService.IssueToken
        Using HttpClient As New Net.Http.HttpClient()

        ' Maps the credential's user name to Email, its role id to Role and its password to
        ' Signature on the request.
        Dim IssueTokenTask As Tasks.Task(Of IssueTokenResponse) = HttpClient.SendIssueTokenRequestAsync(New IssueTokenRequest() With {.Address = _webserviceCredentials.WebServiceUrl,
        .Account = _webserviceCredentials.AccountNumber,
        .ConsumerKey = _webserviceCredentials.ConsumerKey,
        .Email = _webserviceCredentials.UserName,
        .Role = _webserviceCredentials.RoleId,
        .Signature = _webserviceCredentials.Password}, CancellationToken.None)

        ' Uses the same blocking wait and exception wrapping as GetTokenInfo.
        Return IssueTokenTask.Result
        End Using
    End Function

#End Region

#Region " NESTED CLASSES "

    ''' <summary>
    ''' Wraps a Polly synchronous policy that retries a call only when a SoapException carries one
    ''' of the listed fault codes, waiting longer before each retry.
    ''' </summary>
    Private Class RetryHandler

#Region " PRIVATE MEMBERS "

        Private _policy As ISyncPolicy
        Private _retryCount As Integer
        ''' <summary>
        ''' Fault codes that trigger a retry. They are matched as prefixes of the text of the fault
        ''' detail's first child element.
        ''' </summary>
        Private ReadOnly _errorCodes As String() = {"WS_CONCUR_SESSION_DISALLWD", "WS_REQUEST_BLOCKED"}

#End Region

        Public Sub New(ByVal retryCount As Integer)
            _retryCount = retryCount

            ' Allows up to retryCount retries after the first attempt. If the fault is not
            ' matched, or the retries run out, the last exception propagates to the caller.
            _policy = Policy.Handle(Of SoapException)(Function(ex) GetFilteredExceptions(ex)).WaitAndRetry(retryCount, Function(retryAttempt) GetWaitDuration(retryAttempt), Sub(ex, timeSpan, retries, context) OnRetry(ex, timeSpan, retries, context))
        End Sub

#Region " NATIVE DELEGATES "

        Public Function Execute(Of T)(action As Func(Of T)) As T
            ' Runs the delegate under the policy and returns the value from the first attempt that
            ' succeeds.
            Return _policy.Execute(Of T)(action)
        End Function

#End Region

        Private Function GetFilteredExceptions(ex As SoapException) As Object
            ' Null-conditional access turns a fault with no detail or no child node into Nothing,
            ' and such a fault is not retried.
            Dim detailText = ex.Detail?.FirstChild?.InnerText
            ' The prefix test is case-sensitive. For example, detail text beginning with
            ' WS_REQUEST_BLOCKED matches, and the call is retried.
            Return detailText IsNot Nothing AndAlso _errorCodes.Any(Function(ec) detailText.StartsWith(ec))
        End Function

        Private Function GetWaitDuration(retryAttempt As Object) As Object
            ' Polly numbers attempts from 1, so the waits are 2, 4 and 8 seconds. Three retries
            ' therefore add 14 seconds of waiting.
            Return TimeSpan.FromSeconds(2 ^ CDbl(retryAttempt))
        End Function

        Private Sub OnRetry(ex As SoapException, timeSpan As TimeSpan, retries As Integer, context As Context)
        End Sub

    End Class

#End Region

End Class
