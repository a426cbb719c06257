' Sends two authenticated GET requests as extension methods on any HttpMessageInvoker, one that
' issues a token and one that reads token information, and turns the JSON replies into response
' objects. Each method builds the request with a JSON Accept header, attaches an Authorization
' header, sends it, and reads the whole body as text. The first method puts account, email,
' signature and role in an NLAuth header. The second computes an OAuth 1.0 HMAC-SHA256 signature.
' Both handle replies the same way: a reply that carries an error object is returned, not thrown.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Public Module HttpClientRequestExtensions

    <Extension()>
    Public Async Function SendIssueTokenRequestAsync(client As HttpMessageInvoker, request As IssueTokenRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of IssueTokenResponse)
        Dim requestMessage As New HttpRequestMessage With {
            .Method = HttpMethod.Get,
            .RequestUri = New Uri($"{request.Address}/rest/issuetoken?consumerKey={request.ConsumerKey}")
        }

        requestMessage.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

        ' Account, email and signature are percent-escaped so that commas or spaces in them cannot
        ' split the comma-separated header value; the role is inserted as it is.
        requestMessage.Headers.Authorization = New AuthenticationHeaderValue("NLAuth", $"nlauth_account={Uri.EscapeDataString(request.Account)}, nlauth_email={Uri.EscapeDataString(request.Email)}, nlauth_signature={Uri.EscapeDataString(request.Signature)}, nlauth_role={request.Role}")

        Dim responseMessage As HttpResponseMessage = Await client.SendAsync(requestMessage, cancellationToken).ConfigureAwait(False)
        Dim responseContent As String = Await responseMessage.Content.ReadAsStringAsync().ConfigureAwait(False)
        Dim responseObject As IssueTokenResponse = Nothing

        ' Only a 2xx or a 400 body is parsed. Any other status leaves responseObject as Nothing.
        If responseMessage.IsSuccessStatusCode OrElse responseMessage.StatusCode = HttpStatusCode.BadRequest Then
            responseObject = JsonConvert.DeserializeObject(Of IssueTokenResponse)(responseContent)
        End If

        ' When no error object was parsed, a non-success status throws HttpRequestException. For
        ' example, a 400 whose body holds an Error is returned to the caller, while a 400 without
        ' one, or any 500, throws.
        If responseObject?.Error Is Nothing Then
            responseMessage.EnsureSuccessStatusCode()
        End If

        Return responseObject
    End Function

    <Extension()>
    Public Async Function SendTokenInfoRequestAsync(client As HttpMessageInvoker, request As TokenInfoRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of TokenInfoResponse)
        Dim requestMessage As New HttpRequestMessage With {
            .Method = HttpMethod.Get,
            .RequestUri = New Uri($"{request.Address}/rest/tokeninfo")
        }

        requestMessage.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

        ' The nonce is a GUID in "N" format (32 hex digits, no hyphens) and the timestamp is whole
        ' Unix seconds. Both go into the signed text and into the header, so the same values must
        ' be used in each.
        Dim nonce As String = Guid.NewGuid().ToString("N")
        Dim timestamp As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()

        Dim signingKey = $"{request.ConsumerSecret}&{request.TokenSecret}"
        ' The parameters are in alphabetical order, as the OAuth 1.0 signature base string
        ' requires; reordering them makes this signature differ from the one the server computes.
        Dim oauthParameters = $"oauth_consumer_key={Uri.EscapeDataString(request.ConsumerKey)}&oauth_nonce={Uri.EscapeDataString(nonce)}&oauth_signature_method=HMAC-SHA256&oauth_timestamp={timestamp}&oauth_token={Uri.EscapeDataString(request.TokenId)}&oauth_version=1.0"
        ' The base string joins the method, the escaped absolute URI and the parameter string with
        ' "&", and the already-escaped parameter string is escaped again as a whole.
        Dim signingText = $"{requestMessage.Method}&{Uri.EscapeDataString(requestMessage.RequestUri.AbsoluteUri)}&{Uri.EscapeDataString(oauthParameters)}"

        Using algorithm As New HMACSHA256(Encoding.UTF8.GetBytes(signingKey))
            Dim signature As String = Convert.ToBase64String(algorithm.ComputeHash(Encoding.UTF8.GetBytes(signingText)))
            ' The header repeats each signed parameter in quoted form, adds the escaped account as
            ' realm, and escapes the Base64 signature so its "+", "/" and "=" characters survive.
            requestMessage.Headers.Authorization = New AuthenticationHeaderValue("OAuth", $"realm=""{Uri.EscapeDataString(request.Account)}"", oauth_consumer_key=""{Uri.EscapeDataString(request.ConsumerKey)}"", oauth_token=""{Uri.EscapeDataString(request.TokenId)}"", oauth_signature_method=""HMAC-SHA256"", oauth_timestamp=""{timestamp}"", oauth_nonce=""{Uri.EscapeDataString(nonce)}"", oauth_version=""1.0"", oauth_signature=""{Uri.EscapeDataString(signature)}""")
        End Using

        Dim responseMessage As HttpResponseMessage = Await client.SendAsync(requestMessage, cancellationToken).ConfigureAwait(False)
        Dim responseContent As String = Await responseMessage.Content.ReadAsStringAsync().ConfigureAwait(False)
        Dim responseObject As TokenInfoResponse = Nothing

        If responseMessage.IsSuccessStatusCode OrElse responseMessage.StatusCode = HttpStatusCode.BadRequest Then
            responseObject = JsonConvert.DeserializeObject(Of TokenInfoResponse)(responseContent)
        End If

        If responseObject?.Error Is Nothing Then
            responseMessage.EnsureSuccessStatusCode()
        End If

        Return responseObject
    End Function

End Module
