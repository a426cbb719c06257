Imports System.Web.Services.Protocols
Imports Fenmetia.Insight.NetSuite
Imports Fenmetia.Insight.NetSuite.WebServices

Public Class WebServiceTests

    <Fact>
    Public Sub DataCenterUrls_ComeFromTheServer()
        Using standIn As New StandIn()
            ' Both domains returned are the server's own BaseUrl.
            Dim result = standIn.Service().GetDataCenterUrls(StandIn.Account)

            Assert.True(result.status.isSuccess)
            Assert.Equal(standIn.Server.BaseUrl, result.dataCenterUrls.webservicesDomain)
            Assert.Equal(standIn.Server.BaseUrl, result.dataCenterUrls.systemDomain)
        End Using
    End Sub

    <Fact>
    Public Sub WrongTokenSecret_IsRefusedAsANetSuiteFault()
        Using standIn As New StandIn()
            Dim service As New NetSuiteWebService(standIn.Credential(tokenSecret:="wrong"))
            ' Searches for the subsidiary whose name is exactly "Parent Company".
            Dim search As New SubsidiarySearch With {.basic = New SubsidiarySearchBasic With {.name = SuiteTalkFactory.NewSearchStringField("Parent Company", SearchStringFieldOperator.is)}}

            ' The wrong token secret makes the call fail with a SOAP fault.
            Dim fault = Assert.Throws(Of SoapException)(Sub() service.Search(search))

            ' TryHandleNetSuiteSoapException turns this fault into a NetSuiteWebServicesException.
            Assert.Throws(Of NetSuiteWebServicesException)(Sub() SuiteTalkFactory.TryHandleNetSuiteSoapException(fault))
            ' The same search with the default credential finds one record, so the earlier refusal
            ' came from the secret, not from the search.
            Assert.Equal(1, standIn.Service().Search(search).recordList.Length)
        End Using
    End Sub

    <Fact>
    Public Sub TokenInfo_AcceptsTheStoredTokenAndRefusesAnother()
        Using standIn As New StandIn()
            Dim info = standIn.Service().GetTokenInfo()
            ' GetTokenInfo reports a refusal through Error rather than throwing.
            Dim refused = New NetSuiteWebService(standIn.Credential(tokenSecret:="wrong")).GetTokenInfo()

            Assert.Null(info.Error)
            Assert.Equal(StandIn.Account, info.CompanyId)
            Assert.Equal(3, info.RoleId)
            Assert.Equal("INVALID_LOGIN_ATTEMPT", refused.Error.Code)
        End Using
    End Sub

    <Fact>
    Public Sub IssueToken_GivesATokenTheServiceCanSignWith()
        Using standIn As New StandIn()
            Dim issued = standIn.Service().IssueToken()
            ' A wrong password makes IssueToken return an Error.
            Dim refused = New NetSuiteWebService(standIn.Credential(password:="wrong")).IssueToken()

            Assert.NotNull(refused.Error)
            ' This is the default credential with the issued token id and secret in place of the
            ' usual ones. GetTokenInfo accepts it.
            Dim credential As New NetSuiteWebServiceCredential(standIn.Server.BaseUrl, standIn.Server.BaseUrl, "jane.smith@example.com", "Passw0rd!", StandIn.Account, "3",
                                                               "insight-consumer-key", "insight-consumer-secret", issued.TokenId, issued.TokenSecret, Nothing)
            Assert.Equal(StandIn.Account, New NetSuiteWebService(credential).GetTokenInfo().CompanyId)
        End Using
    End Sub

End Class
