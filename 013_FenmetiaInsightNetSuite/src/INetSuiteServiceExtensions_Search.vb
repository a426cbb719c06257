' Runs custom-record searches against the service and gathers paged results. Two helpers get a
' basic custom record search for the given record type from the factory, then set either custom
' field criteria or an exact external id match before searching. SearchAll runs any search,
' fetches pages 2 through totalPages by search id, and merges every record into one result whose
' totalRecords is the merged count.
Imports Fenmetia.Insight.NetSuite.WebServices

Public Module INetSuiteServiceExtensions_Search

    <System.Runtime.CompilerServices.Extension>
    Public Function SearchByCustomFields(target As INetSuiteService, customRecordType As CustomizationRef, searchFields As IEnumerable(Of SearchCustomField)) As SearchResult

        Dim search As CustomRecordSearchBasic = SuiteTalkFactory.NewCustomRecordSearchBasic(customRecordType)

        search.customFieldList = searchFields.ToArray()

        Return target.Search(search)

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function SearchByExternalId(target As INetSuiteService, customRecordType As CustomizationRef, id As String) As SearchResult

        Dim search As CustomRecordSearchBasic = SuiteTalkFactory.NewCustomRecordSearchBasic(customRecordType)

        search.externalIdString = New SearchStringField With {
            .[operator] = SearchStringFieldOperator.[is],
            .operatorSpecified = True,
            .searchValue = id
        }

        Return target.Search(search)

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function SearchAll(target As INetSuiteService, search As SearchRecord) As SearchResult

        Dim collected As New List(Of Record)
        Dim timer As Stopwatch = Stopwatch.StartNew()

        Dim result As SearchResult = target.Search(search)

        If result.status.isSuccess Then

            Dim searchId As String = result.searchId
            Dim pages As Integer = result.totalPages

            collected.AddRange(result.recordList)

            ' When totalPages is 0 or 1 the loop does not run. A page that succeeds with no
            ' records is skipped, while a failed page stops fetching and keeps the records
            ' gathered so far.
            For page As Integer = 2 To pages

                result = target.SearchMoreWithId(searchId, page)

                If result.status.isSuccess AndAlso result.totalRecords > 0 Then
                    collected.AddRange(result.recordList)
                ElseIf result.status.isSuccess = False Then
                    Exit For
                End If

            Next

        End If

        timer.Stop()

        ' The returned object is the last page fetched, so its status and searchId come from that
        ' page, with its list replaced by all collected records. If the first search failed, the
        ' list is empty and totalRecords is 0.
        result.recordList = collected.ToArray()
        result.totalRecords = collected.Count

        Return result

    End Function

End Module
