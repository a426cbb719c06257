''' <summary>
''' Loads the account's transaction body, transaction column and other custom field definitions from
''' NetSuite once and keeps them in a shared list, each wrapped as a CustomFieldInfo with any
''' predefined values. GetAll logs in, calls LoadCustomSegments for each customization type, then
''' logs out. LoadCustomSegments gets the ids from GetCustomizationRefs and reads all the records in
''' one GetList call. For fields that select a custom record type, it fills in the values through
''' GetCustomRecordType and GetCustomSegmentValues. The cache and Current are Shared, so every
''' instance reads and fills the same list, and Current is the instance constructed last.
''' </summary>
Public Class CustomSegmentRepository
    Private Const LOG_CATEGORY = "NetSuite Custom Fields"
    Private ReadOnly Service As INetSuiteService
    Private Shared _current As CustomSegmentRepository
    ''' <summary>
    ''' An empty list means not loaded, so a load that fails or finds nothing is tried again on the
    ''' next GetAll call.
    ''' </summary>
    Private Shared _customSegementInfos As List(Of CustomFieldInfo) = New List(Of CustomFieldInfo)

    Private Sub LogText(text As String)
        Trace.WriteLine(text, LOG_CATEGORY)
    End Sub

    Public Sub New(netsuiteService As INetSuiteService)
        Service = netsuiteService
        _current = Me
    End Sub

    Public Shared ReadOnly Property Current As CustomSegmentRepository
        Get
            Return _current
        End Get
    End Property

    Public Function Get_ByName(name As String, customFieldType As CustomFieldType) As CustomFieldInfo
        ' A journal mapping names a field by its script id, a budget upload by the segment's name
        ' (its label); the field type must agree too. Returns Nothing when no field matches.
        Return GetAll().FirstOrDefault(Function(cs) (cs.ScriptId = name OrElse cs.Name = name) AndAlso cs.CustomFieldType = customFieldType)
    End Function

    Public Function GetAll() As IEnumerable(Of CustomFieldInfo)
        ' Loading happens only when the setting is on and the cache is empty; otherwise the shared
        ' list is returned as it stands.
        If AppSettingsHelpers.LoadJournalUploadCustomFields AndAlso _customSegementInfos.Count = 0 Then
            LogText("Loading Custom records...")

            Try
                ' Login comes before all three lookups, and the Finally logs out even when a load
                ' throws.
                Service.Login()

                LogText("Searching for possible Journal header custom records...")
                LoadCustomSegments(
                    WebServices.GetCustomizationType.transactionBodyCustomField,
                    Function(r)
                        Dim bodyField = CType(r, WebServices.TransactionBodyCustomField)
                        Return New CustomFieldInfo(bodyField)
                    End Function)

                LogText("Searching for possible Journal Line custom records")
                LoadCustomSegments(
                    WebServices.GetCustomizationType.transactionColumnCustomField,
                    Function(r)
                        Dim columnField = CType(r, WebServices.TransactionColumnCustomField)
                        Return New CustomFieldInfo(columnField)
                    End Function)

                LogText("Searching for possible Budget custom records")
                LoadCustomSegments(
                    WebServices.GetCustomizationType.otherCustomField,
                    Function(r) New CustomFieldInfo(CType(r, WebServices.OtherCustomField)))
            Catch
                ' Clearing drops fields already added by earlier types, so a partial cache is not
                ' kept; the exception then goes on to the caller.
                _customSegementInfos.Clear()
                Throw
            Finally
                Service.Logout()
            End Try
        End If
        Return _customSegementInfos
    End Function

    ''' <summary>
    ''' The delegate turns the read Record into a CustomFieldInfo of the matching field class; a
    ''' wrong cast throws and reaches GetAll's Catch.
    ''' </summary>
    Private Sub LoadCustomSegments(customizationType As WebServices.GetCustomizationType, lookupDelegate As Func(Of WebServices.Record, CustomFieldInfo))
        Dim segmentRefs As IEnumerable(Of WebServices.CustomizationRef) = GetCustomizationRefs(customizationType)
        ' A failed lookup gives an empty array, which skips the fetch.
        If segmentRefs.Count > 0 Then
            LogText($"{segmentRefs.Count} found")

            LogText("Retrieving records...")

            ' The refs are an array of CustomizationRef, and array covariance lets it pass as
            ' BaseRef() for one batched GetList.
            Dim response = Service.GetList(CType(segmentRefs, WebServices.BaseRef()))

            If response.status.isSuccess Then
                Dim errorCount = 0
                For Each readResponse In response.readResponse
                    If (Not readResponse.status.isSuccess) Then
                        errorCount += 1
                        ' A failed status must carry at least one detail, or First throws.
                        With readResponse.status.statusDetail.First
                            LogText($"Unable to retrieve custom record: {.code} - {.message}")
                        End With

                    Else
                        Dim customSegment = lookupDelegate(readResponse.record)

                        ' Fields whose AppliesTo is False are dropped and never cached.
                        If customSegment.AppliesTo Then
                            LogText($"Custom record '{customSegment.Name}' retrieved")

                            LogText($"Checking for predefined values")
                            If customSegment.SelectRecordType IsNot Nothing Then
                                Dim customRT = GetCustomRecordType(customSegment.SelectRecordType.internalId)
                                ' If the record type can't be read, the field is still cached,
                                ' just without CustomRecordType or values.
                                If customRT IsNot Nothing Then
                                    customSegment.CustomRecordType = customRT
                                    Dim records = GetCustomSegmentValues(customRT.internalId)

                                    LogText($"{records.Count} found")
                                    customSegment.SetValues(records)
                                End If
                            Else
                                LogText("No predefined values to retrieve")
                            End If

                            LogText($"Custom record '{customSegment.Name}' has been successfully loaded")
                            _customSegementInfos.Add(customSegment)
                        End If
                    End If
                Next
            Else
                With response.status.statusDetail.First
                    LogText($"Unable to retrieve custom records: {.code} - {.message}")
                End With
            End If
        End If
        ' This counts the whole shared list, so the total grows across calls: 2 body fields, then
        ' 3 column fields, log 2 and then 5.
        LogText($"{_customSegementInfos.Count} custom records loaded")
    End Sub

    Public Function GetCustomRecordType(internalId As String) As WebServices.CustomRecordType

        Dim result As WebServices.CustomRecordType = Nothing
        ' On failure the status detail is logged and Nothing is returned.
        Dim recRef = SuiteTalkFactory.NewRecordRef(internalId, Nothing, WebServices.RecordType.customRecordType)
        Dim readResponse = Service.Get(recRef)

        If readResponse.status.isSuccess Then
            result = CType(readResponse.record, WebServices.CustomRecordType)
        Else
            With readResponse.status.statusDetail.First
                LogText($"{ .code} - { .message}")
            End With
        End If
        Return result
    End Function

    Private Function GetPropertyValue(r As WebServices.Record, propertyName As String) As Object

        Dim t = r.GetType
        ' The property must exist on the record's runtime type, because GetProperty returns
        ' Nothing for an unknown name.
        Dim tPropery = t.GetProperty(propertyName)
        Return tPropery.GetValue(r)

    End Function
    Private Function GetCustomizationRefs(getCustomizationType As WebServices.GetCustomizationType) As IEnumerable(Of WebServices.CustomizationRef)
        ' Starting with an empty array means a failed lookup yields no refs rather than Nothing.
        Dim result As IEnumerable(Of WebServices.CustomizationRef) = New WebServices.CustomizationRef() {}
        Dim customizationType = New WebServices.CustomizationType With {
            .getCustomizationType = getCustomizationType,
            .getCustomizationTypeSpecified = True
        }
        Dim refResult = Service.GetCustomizationId(customizationType, False)
        If refResult.status.isSuccess Then
            result = refResult.customizationRefList.ToArray
        Else
            With refResult.status.statusDetail.First
                LogText($"{ .code} - { .message}")
            End With
        End If

        Return result
    End Function
    Private Function GetCustomSegmentValues(internalId As String) As IEnumerable(Of WebServices.CustomRecord)
        Dim csRecS = New WebServices.CustomRecordSearch
        ' The search matches custom records by record type, referenced through the custom record
        ' type's internal id.
        Dim cbS = New WebServices.CustomRecordSearchBasic With {
            .recType = SuiteTalkFactory.NewRecordRef(internalId, Nothing, WebServices.RecordType.customRecord)
        }
        csRecS.basic = cbS

        Dim result = Enumerable.Empty(Of WebServices.CustomRecord)()
        Dim sr = Service.Search(csRecS)
        If sr.status.isSuccess Then
            ' A failed search or zero total records gives an empty sequence; only the CustomRecord
            ' entries of the record list are kept.
            If sr.totalRecords > 0 Then
                result = sr.recordList.OfType(Of WebServices.CustomRecord)().ToArray
            End If
        Else
            LogText($"Unable to load custom segment values: {sr.status.statusDetail.First.message}")
        End If

        Return result

    End Function

End Class
