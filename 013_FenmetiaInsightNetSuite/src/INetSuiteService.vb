' Contract for calling the NetSuite web service through the WebServices types, so callers can
' depend on this interface instead of a concrete client. Single-record calls return a
' WriteResponse or ReadResponse. The list forms take arrays and return the matching list response.
Imports Fenmetia.Insight.NetSuite.WebServices

Public Interface INetSuiteService

#Region " Methods "

    Sub Login()
    Sub Logout()

    Function Add(record As Record) As WriteResponse
    Function AddList(records() As Record) As WriteResponseList
    Function UpdateList(records() As Record) As WriteResponseList
    Function DeleteList(baseRefs() As BaseRef, deletionReason As DeletionReason) As WriteResponseList
    Function GetAll(record As GetAllRecord) As GetAllResult
    Function Search(searchRecord As SearchRecord) As SearchResult
    ''' <summary>
    ''' Fetches a further page of an earlier search, identified by its search id, at the given page
    ''' index.
    ''' </summary>
    Function SearchMoreWithId(searchId As String, pageIndex As Integer) As SearchResult
    Function Update(record As Record) As WriteResponse
    Function [Get](baseRef As BaseRef) As ReadResponse
    Function GetList(baserefs() As BaseRef) As ReadResponseList
    Function GetCustomizationId(customizationType As CustomizationType, includeInactives As Boolean) As GetCustomizationIdResult
    Function GetDataCenterUrls(account As String) As GetDataCenterUrlsResult
    Function GetTokenInfo() As TokenInfoResponse
    Function IssueToken() As IssueTokenResponse

#End Region

End Interface
