' Discovers NetSuite custom segments through the SuiteTalk service and caches the ones attached to
' Budget records in a dictionary shared by every instance. LoadBudgetCustomSegments clears the
' cache and looks up customization refs whose scriptId contains "cseg". It then reads each field
' definition, fetches the custom record type it selects and searches that type's values. The
' Shared members CustomSegments and TryGetCustomSegment read the cache. Each public loader
' brackets its service calls between Login and Logout, with Logout in a Finally block.
Imports Fenmetia.Insight.NetSuite.WebServices

Public Class CustomSegmentManager

    Private ReadOnly _service As INetSuiteService
    ''' <summary>
    ''' Shared, so one load serves all instances; keyed by the OtherCustomField label with the
    ''' default case-sensitive comparer.
    ''' </summary>
    Private Shared _customSegmentInfos As New Dictionary(Of String, CustomSegmentInfo)()
    ''' <summary>
    ''' Becomes True after any load attempt, including one that logged errors or threw, so it
    ''' signals "attempted", not "succeeded".
    ''' </summary>
    Private Shared _Loaded As Boolean = False

    Public Shared ReadOnly Property Loaded As Boolean
        Get
            Return _Loaded
        End Get
    End Property

    Public Shared ReadOnly Property CustomSegments As IEnumerable(Of CustomSegmentInfo)
        Get
            ' The query is deferred, so it sorts by Name at enumeration time and reflects the
            ' dictionary's contents at that moment.
            Return _customSegmentInfos.Values.OrderBy(Function(item) item.Name)
        End Get
    End Property

    Public Sub New(netsuiteService As INetSuiteService)
        _service = netsuiteService
    End Sub

    Public Function GetJournalCustomSegments() As IEnumerable(Of String)
        Try
            ' Logout in the Finally block runs even if a call below throws.
            _service.Login()

            'get all my custom segments (body fields)
            Dim allCustomSegments = GetCustomizationRefs(GetCustomizationType.transactionBodyCustomField)

            'load custom segment definitions
            Dim cusSegInfo = _service.GetList(DirectCast(allCustomSegments, BaseRef()))

            'load custom segment values
            For Each cusSeg In cusSegInfo.readResponse
                ' Failed reads are skipped without logging, unlike in LoadBudgetCustomSegments.
                If Not cusSeg.status.isSuccess Then Continue For
                Dim customField = CType(cusSeg.record, TransactionBodyCustomField)
                Dim selectRecordType = customField.selectRecordType

                Dim recRef = SuiteTalkFactory.NewRecordRef(selectRecordType.internalId, selectRecordType.name, RecordType.customRecordType)
                Dim fullRecord = _service.Get(recRef)
                GetCustomSegmentValues(selectRecordType.internalId)
            Next

        Finally
            _service.Logout()

        End Try
        Return Nothing
    End Function


    Public Sub LoadBudgetCustomSegments()
        Try
            _service.Login()
            ' Clearing first makes a reload replace rather than merge, and leaves the cache empty
            ' if nothing loads.
            _customSegmentInfos.Clear()

            Dim allCustomSegments = GetCustomizationRefs(GetCustomizationType.otherCustomField)
            ' With no refs, GetList is never called and the cache stays empty.
            If allCustomSegments.Count() > 0 Then
                ' GetList takes an array, so the filtered sequence is materialised here.
                Dim response = _service.GetList(allCustomSegments.ToArray())
                If response.status.isSuccess Then
                    For Each cusSeg In response.readResponse
                        If cusSeg.status.isSuccess Then
                            Dim otherCf = CType(cusSeg.record, OtherCustomField)
                            ' Only fields whose record type is named Budget (any casing) become
                            ' cached segments.
                            If otherCf.recType.name.Equals("Budget", StringComparison.OrdinalIgnoreCase) Then
                                Dim selectRecordType = otherCf.selectRecordType
                                ' The field's selectRecordType names the custom record type that
                                ' holds the segment's selectable values.
                                Dim recRef = SuiteTalkFactory.NewRecordRef(selectRecordType.internalId, selectRecordType.name, RecordType.customRecordType)
                                Dim recordTypeResponse = _service.Get(recRef)
                                If recordTypeResponse.status.isSuccess Then

                                    'load each custom segment recordtype
                                    Dim customRecords = GetCustomSegmentValues(selectRecordType.internalId)
                                    ' Segments with no values are left out, and for duplicate
                                    ' labels the first one read wins.
                                    If customRecords.Count > 0 AndAlso Not _customSegmentInfos.ContainsKey(otherCf.label) Then
                                        _customSegmentInfos.Add(otherCf.label, New CustomSegmentInfo(otherCf.internalId, CType(recordTypeResponse.record, CustomRecordType), customRecords, CustomFieldType.Budget))
                                    End If
                                Else
                                    ' The field is skipped and the loop goes on to the next one.
                                    Trace.WriteLine($"Unable to load CustomRecordType: {recordTypeResponse.status.statusDetail.First().message}")
                                End If
                            End If
                        Else
                            Trace.WriteLine($"Unable to load OtherCustomField: {cusSeg.status.statusDetail.First().message}")
                        End If
                    Next
                Else
                    Trace.WriteLine($"Unable to load OtherCustomFields: {response.status.statusDetail.First().message}")
                End If
            End If
        Finally
            ' Set before Logout and inside Finally, so even a thrown exception marks the cache as
            ' loaded.
            _Loaded = True
            _service.Logout()

        End Try
    End Sub

    Public Shared Function TryGetCustomSegment(key As String, ByRef value As CustomSegmentInfo) As Boolean
        ' On a miss, TryGetValue sets value to Nothing, and the function returns False.
        If _customSegmentInfos.TryGetValue(key, value) Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function GetCustomizationRefs(getCustizationType As GetCustomizationType) As IEnumerable(Of CustomizationRef)
        ' Starts as an empty array so callers get a countable sequence when the lookup fails.
        Dim results As IEnumerable(Of CustomizationRef) = New CustomizationRef() {}

        'Get list of available custom lists
        Dim custType As New CustomizationType()
        custType.getCustomizationType = getCustizationType
        ' Without the Specified flag, the SOAP proxy leaves the enum value out of the request.
        custType.getCustomizationTypeSpecified = True

        Dim custTypeResult = _service.GetCustomizationId(custType, False)
        If custTypeResult.status.isSuccess Then
            'we filter on CSEG in scriptId
            results = custTypeResult.customizationRefList.Where(Function(cr) cr.scriptId IsNot Nothing AndAlso cr.scriptId.Contains("cseg")).ToArray
        End If

        Return results
    End Function

    Private Function GetCustomSegmentValues(internalId As String) As IEnumerable(Of CustomRecord)
        Dim search As New CustomRecordSearch()
        Dim basicSearch As New CustomRecordSearchBasic()
        ' The recType ref limits the search to instances of the one custom record type given by
        ' internalId.
        basicSearch.recType = SuiteTalkFactory.NewRecordRef(internalId, Nothing, RecordType.customRecord)

        search.basic = basicSearch

        ' Defaults to empty, so a failed or empty search returns an empty sequence, not Nothing.
        Dim values As IEnumerable(Of CustomRecord) = Enumerable.Empty(Of CustomRecord)()
        Dim searchResponse = _service.Search(search)
        If Not searchResponse.status.isSuccess Then
            Trace.WriteLine($"Unable to load custom segment values: {searchResponse.status.statusDetail.First().message}")
        Else
            If searchResponse.totalRecords > 0 Then
                ' OfType drops any entries that are not CustomRecord, and ToArray fixes the
                ' results before returning.
                values = searchResponse.recordList.OfType(Of CustomRecord)().ToArray()
            End If
        End If
        Return values
    End Function

End Class
