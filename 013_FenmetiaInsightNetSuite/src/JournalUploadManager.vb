' Converts journal headers into NetSuite JournalEntry records and sends them through the service
' in batches. Upload logs in and groups the headers by ContextName. For each group it raises a
' preparing event that can cancel the rest, then builds one JournalEntry per header by resolving
' periods, subsidiaries, accounts and other references, then adds new entries before updating
' existing ones. Lookup failures and validation problems are recorded in the shared UploadResults
' instead of throwing. That running error count gates later work: once any error exists, later
' headers skip filling and no further batch is uploaded. Logout runs whether or not login or
' upload succeeds.
Imports Polly
Imports Fenmetia.Insight.NetSuite.WebServices

Public NotInheritable Class JournalUploadManager
    Inherits UploadManager

    ' Manages uploading of Journals

    Public Sub New(netsuiteService As INetSuiteService, connectionString As String, Optional customSegmentRepository As CustomSegmentRepository = Nothing)
        MyBase.New(netsuiteService, connectionString, customSegmentRepository)
    End Sub

    ''' <summary>
    ''' Reset comes first so the returned counts cover only this call. The Finally block logs out
    ''' even when Login returns False or preparation throws. The same UploadResults object that
    ''' collected errors during preparation is what gets returned.
    ''' </summary>
    Public Function Upload(journals As IEnumerable(Of JournalHeader)) As UploadResults
        UploadResults.Reset()
        Try
            If Login() Then
                PrepareAndUploadJournals(journals)
            End If
        Finally
            Service.Logout()
        End Try
        Return Me.UploadResults
    End Function

    Private Function PrepareAndUploadJournals(journals As IEnumerable(Of JournalHeader)) As Boolean

        ' Each ContextName group becomes one batch named after that context. GroupBy is deferred,
        ' so Count and the loop each enumerate the source, which must yield the same headers both
        ' times.
        Dim groupedJournals = journals.GroupBy(Function(j) j.ContextName)
        Dim failed As Boolean = False
        Dim total As Integer = groupedJournals.Count()
        Dim index As Integer = 0

        For Each grp In groupedJournals
            ' index is 1-based, so the first of three groups reports 1 of 3.
            index += 1
            Dim contextName = grp.Key
            Dim preparingArgs As New PreparingEventArgs(contextName, index, total)
            OnPreparing(preparingArgs)

            ' A cancelled preparing event stops all remaining groups and marks the run as failed;
            ' groups already uploaded stay uploaded.
            If preparingArgs.Cancel Then
                failed = True
                Exit For
            End If

            Dim estimatedRecordCount = PredictJournalCount(grp)
            Dim progressInfo As New ProgressChangedEventArgs(0, estimatedRecordCount, contextName, index, total)

            ' Prepare the journals
            Dim journalBatch = GetJournalBatch(grp)
            OnPrepared(New CompletedEventArgs(estimatedRecordCount))

            ' Upload the Records
            If Me.UploadResults.TotalErrorCount = 0 Then
                failed = UploadJournalBatch(journalBatch)
            End If
        Next

        Return failed

    End Function


    ' Returns a more accurate estimate (compared to JournalLines().Count()) of how many JournalEntries will be created or updated by the import in this batch
    Private Function PredictJournalCount(journalHeaders As IEnumerable(Of JournalHeader)) As Integer
        ' GetJournalBatch creates exactly one JournalEntry per header, so the header count matches
        ' the number of records in the batch.
        Return journalHeaders.Count()
    End Function

    Private Function UploadJournalBatch(journalBatch As UploadBatch(Of JournalEntry)) As Boolean

        Dim sw As New System.Diagnostics.Stopwatch()
        sw.Start()
        OnUploading(New UploadingEventArgs(journalBatch.SheetName))

        ' A record without internalId goes to Add and one with internalId goes to Update; for
        ' example, records with internalIds Nothing, "55", Nothing split into two adds and one
        ' update.
        Dim addRecords As JournalEntry() = journalBatch.Records.Where(Function(j) j.internalId Is Nothing).ToArray()
        Dim updateRecords As JournalEntry() = journalBatch.Records.Where(Function(j) j.internalId IsNot Nothing).ToArray()
        Dim failed As Boolean = False

        ' Upload new records
        failed = UploadRecords(addRecords, UploadType.Add, journalBatch.SheetName)

        ' Updates are attempted only when the adds did not fail; the Uploaded event below is
        ' raised either way.
        If Not failed Then
            ' Upload updates
            failed = UploadRecords(updateRecords, UploadType.Update, journalBatch.SheetName)
        End If

        OnUploaded(New UploadedEventArgs(journalBatch.SheetName))
        sw.Stop()

        Return failed

    End Function

    ' Returns an UploadBatch object containing an array of NetSuite Journals ready to be uploaded for the given JournalHeaders
    Private Function GetJournalBatch(journalHeaders As IEnumerable(Of JournalHeader)) As UploadBatch(Of JournalEntry)
        ' Groups produced by GroupBy always hold at least one header, so First cannot throw here
        ' and gives the group's shared ContextName.
        Dim contextName As String = journalHeaders.First().ContextName
        Dim journalList As New List(Of JournalEntry)()

        For Each journalHeader In journalHeaders
            Dim netsuiteJournal As JournalEntry = GetJournalEntry(journalHeader)
            journalList.Add(netsuiteJournal)
        Next

        Return New UploadBatch(Of JournalEntry)(contextName, journalList)
    End Function

    ''' <summary>
    ''' Reference lookups run for every header and record errors without stopping, so one pass
    ''' reports every problem in the header. Filling the entry and building its lines happen only
    ''' while the error count is still zero.
    ''' </summary>
    Private Function GetJournalEntry(journalUpload As JournalHeader) As JournalEntry
        Dim journalEntry As New JournalEntry()
        Dim contextName = journalUpload.ContextName


        ' If an EntryNo has been specified, then the journal exists and will be updated
        If Not String.IsNullOrWhiteSpace(journalUpload.EntryNo) Then
            ' If EntryNo names a journal that cannot be found, a fresh entry replaces whatever the
            ' lookup left, so the header is uploaded as an Add instead of an Update.
            If (Not TryGetJournal(journalUpload.EntryNo, journalEntry)) Then
                ' Journal doesn't exist anymore, so create a new one
                journalEntry = New JournalEntry()
            End If
        End If

        ' If no period provided, or no period can be found, the upload fails
        Dim accountingPeriod As Period = Nothing
        ' A blank Period is not an error: accountingPeriod stays Nothing and FillJournalEntry
        ' leaves the posting period untouched. The header's subsidiary text is passed to the
        ' period lookup along with the period name.
        If (Not String.IsNullOrEmpty(journalUpload.Period)) Then
            If (Not TryGetPeriod(journalUpload.Period, journalUpload.Subsidiary, accountingPeriod)) Then
                UploadResults.AddError(contextName, 3010, "PERIOD_NOT_FOUND", String.Format(My.Resources.Messages.Period_Not_Found, journalUpload.Period))
            End If
        End If

        Dim subsidiary As Subsidiary = Nothing
        If (Not String.IsNullOrWhiteSpace(journalUpload.Subsidiary)) Then
            If (Not TryGetSubsidiary(journalUpload.Subsidiary, subsidiary)) Then
                UploadResults.AddError(contextName, 3001, "SUBSIDIARY_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Subsidiary, journalUpload.Subsidiary))
            End If

            ' Only return error if new subsidiary is not same as validated subsidiary
            If journalEntry.subsidiary IsNot Nothing AndAlso subsidiary IsNot Nothing AndAlso (Not journalEntry.subsidiary.internalId.Equals(subsidiary.internalId)) Then
                UploadResults.AddError(contextName, 3100, "SUBSIDIARY_ALREADY_SET", $"Unable to change subsidiary for Journal '{journalUpload.EntryNo}' due to existing line items. Please post a new Journal.")
            End If
        End If

        Dim customForm As RecordRef = Nothing
        If (Not String.IsNullOrWhiteSpace(journalUpload.CustomForm)) Then
            ' The custom form value is used directly as an internalId with no lookup, so an
            ' unknown form is not detected here.
            customForm = New RecordRef() With {.internalId = journalUpload.CustomForm}
        End If

        Dim customSegmentRefs As IEnumerable(Of CustomSegmentFieldRef) = GetCustomSegmentFieldRefs(journalUpload.CustomSegments, contextName)

        ' If any errors were encountered (such as subsidiary not found), skip the rest of journalEntry creation and return here
        If UploadResults.TotalErrorCount > 0 Then
            Return journalEntry
        End If

        journalEntry = FillJournalEntry(journalEntry, subsidiary, journalUpload.EntryNo, accountingPeriod, journalUpload.TransactionDate, journalUpload.Memo, journalUpload.ReversalDate, journalUpload.DeferEntry, customSegmentRefs, customForm)

        ' Add Lines
        If journalUpload.Lines IsNot Nothing Then

            Dim lineList As New List(Of JournalEntryLine)()

            For Each journalLine In journalUpload.Lines
                Dim netsuiteJournalLine As JournalEntryLine = NewJournalEntryLine(journalLine, contextName)
                lineList.Add(netsuiteJournalLine)
            Next

            ' The new line list replaces any lines the loaded journal had, so an update sends
            ' exactly the header's lines.
            journalEntry.lineList = New JournalEntryLineList()
            journalEntry.lineList.line = lineList.ToArray()

            ' Validation only records errors; the entry is still returned, and the nonzero error
            ' count is what blocks the upload in PrepareAndUploadJournals.
            ValidateJournalLines(lineList, journalUpload.ContextName)

        End If

        Return journalEntry
    End Function

    ''' <summary>
    ''' Sums debits as positive, credits as negative and tax amounts as positive, then requires the
    ''' total to be within 0.001 of zero. For example, debit 110 with credit 110 balances; debit
    ''' 100, credit 110 and tax 10 also balances; debit 100, credit 100 and tax 5 is out by 5.
    ''' </summary>
    Private Sub ValidateJournalLines(journalLines As List(Of JournalEntryLine), sheetName As String)
        Dim currentTotal As Double = 0
        For Each journalLine In journalLines
            If journalLine.debitSpecified Then
                currentTotal += journalLine.debit
            End If
            If journalLine.creditSpecified Then
                currentTotal += ( - journalLine.credit)
            End If
            If journalLine.tax1AmtSpecified Then
                currentTotal += journalLine.tax1Amt
            End If

            ' Ensure that a line with a tax code has a tax1Amt
            If journalLine.taxCode IsNot Nothing AndAlso Not journalLine.tax1AmtSpecified
                UploadResults.AddError(sheetName, 3010, "TAX_AMOUNT_NOT_SPECIFIED", $"Tax Amount has not been provided for Tax Code '{journalLine.taxCode.name}'. Please ensure if a line item Tax Code has been set that the Tax Amount is also provided.")
            End If

            ' Ensure that a line with tax1Amt has a tax code
            If journalLine.tax1AmtSpecified AndAlso (journalLine.tax1Amt > 0) AndAlso (journalLine.taxCode Is Nothing)
                UploadResults.AddError(sheetName, 3010, "TAX_CODE_NOT_SPECIFIED", $"Tax Code has not been provided for Tax Amount '{journalLine.tax1Amt}'. Please ensure if a line item Tax Amount has been set that a Tax Code is also provided.")
            End If
        Next

        If (Math.Abs(currentTotal) > 0.001) Then
            UploadResults.AddError(sheetName, 3011, "JOURNAL_LINES_DO_NOT_BALANCE", $"Journal lines are out of balance by '{currentTotal}'.")
        End If
    End Sub

    ''' <summary>
    ''' Resolves each segment definition into a field reference. An unknown segment records an error
    ''' and is skipped, and a blank value produces no reference and no error. Free-form text fields
    ''' carry the raw value, while other types must resolve to a custom record whose internalId is
    ''' used instead.
    ''' </summary>
    Private Function GetCustomSegmentFieldRefs(customSegments As IEnumerable(Of CustomSegmentDefinition), sheetName As String) As IEnumerable(Of CustomSegmentFieldRef)

        Dim retVal As New List(Of CustomSegmentFieldRef)

        For Each customSegment In customSegments

            Dim fieldInfo As CustomFieldInfo = Nothing
            If Not TryGetCustomSegment(customSegment, fieldInfo) Then
                UploadResults.AddError(sheetName, 3010, "CUSTOMSEGMENT_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_CustomSegment, customSegment.Name))
                Continue For
            End If

            Dim customRecord As CustomRecord = Nothing
            If Not String.IsNullOrWhiteSpace(customSegment.Value) Then
                If fieldInfo.FieldType = CustomizationFieldType._freeFormText Then
                    retVal.Add(New CustomSegmentFieldRef(fieldInfo.InternalId, customSegment.Value, fieldInfo.FieldType))
                    Continue For
                End If

                If TryGetCustomRecord(fieldInfo, customSegment.Value, customRecord) Then
                    retVal.Add(New CustomSegmentFieldRef(fieldInfo.InternalId, customRecord.internalId, fieldInfo.FieldType))
                Else
                    UploadResults.AddError(sheetName, 3011, "CUSTOMSEGMENT_VALUE_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_CustomSegmentValue, customSegment.Value))
                End If
            End If
        Next

        Return retVal

    End Function

    ''' <summary>
    ''' Only fields with a supplied value are written, so when the entry was loaded from an existing
    ''' journal, blank header fields keep the journal's current values. The custom field list is
    ''' replaced as a whole, and only when at least one segment reference exists.
    ''' </summary>
    Private Function FillJournalEntry(journalEntry As JournalEntry, subsidiary As Subsidiary, transactionId As String, period As Period, transactionDate As Date?, memoText As String, reversalDate As Date?, deferEntry As Boolean?, customSegmentFieldRefs As IEnumerable(Of CustomSegmentFieldRef), customForm As RecordRef) As JournalEntry
        If subsidiary IsNot Nothing Then
            journalEntry.subsidiary = SuiteTalkFactory.NewRecordRef(subsidiary.internalId, subsidiary.name, RecordType.subsidiary)
        End If

        If period IsNot Nothing Then
            journalEntry.postingPeriod = SuiteTalkFactory.NewRecordRef(period.PeriodId, Nothing, RecordType.accountingPeriod)
        End If

        If transactionDate.HasValue Then
            journalEntry.tranDate = transactionDate.Value
            journalEntry.tranDateSpecified = True
        End If

        If Not String.IsNullOrWhiteSpace(transactionId) Then
            journalEntry.tranId = transactionId
        End If

        If Not String.IsNullOrWhiteSpace(memoText) Then
            journalEntry.memo = memoText
        End If

        If reversalDate.HasValue Then
            journalEntry.reversalDate = reversalDate.Value
            journalEntry.reversalDateSpecified = True
        End If

        If deferEntry.HasValue Then
            journalEntry.reversalDefer = deferEntry.Value
            journalEntry.reversalDeferSpecified = True
        End If

        ' Add Custom Segments
        Dim cfrList As New List(Of CustomFieldRef)()
        If customSegmentFieldRefs.Count() > 0 Then
            For Each cfr In customSegmentFieldRefs
                cfrList.Add(cfr.ToCustomFieldRef())
            Next
            journalEntry.customFieldList = cfrList.ToArray()
        End If

        If customForm IsNot Nothing Then
            journalEntry.customForm = customForm
        End If

        Return journalEntry
    End Function

    ''' <summary>
    ''' Resolves each named reference before building the line. A failed lookup records an error,
    ''' but the line is still built with that reference left out, and the caller's error count then
    ''' keeps the journal from uploading. The account is looked up by number and type first, then by
    ''' name.
    ''' </summary>
    Private Function NewJournalEntryLine(journalLine As JournalLine, sheetName As String) As JournalEntryLine
        Dim account As Account = Nothing
        If Not String.IsNullOrWhiteSpace(journalLine.Account) Then
            If Not TryGetAccountByNumber(journalLine.Account, journalLine.AccountType, account) Then
                If Not TryGetAccountByName(journalLine.Account, account) Then
                    UploadResults.AddError(sheetName, 3000, "ACCOUNT_NOT_FOUND", String.Format(My.Resources.Messages.Account_Not_Found, journalLine.Account))
                End If
            End If
        End If

        Dim classification As Classification = Nothing
        If Not String.IsNullOrWhiteSpace(journalLine.Class) Then
            If Not TryGetClassification(journalLine.Class, journalLine.ClassType, classification) Then
                UploadResults.AddError(sheetName, 3002, "CLASS_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Class, journalLine.Class))
            End If
        End If

        Dim department As Department = Nothing
        If Not String.IsNullOrWhiteSpace(journalLine.Department) Then
            If Not TryGetDepartment(journalLine.Department, journalLine.DepartmentType, department) Then
                UploadResults.AddError(sheetName, 3003, "DEPARTMENT_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Department, journalLine.Department))
            End If
        End If

        Dim location As Location = Nothing
        If Not String.IsNullOrWhiteSpace(journalLine.Location) Then
            If Not TryGetLocation(journalLine.Location, journalLine.LocationType, location) Then
                UploadResults.AddError(sheetName, 3003, "LOCATION_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Location, journalLine.Location))
            End If
        End If

        Dim taxCode As SalesTaxItem = Nothing
        If Not String.IsNullOrWhiteSpace(journalLine.TaxCode) Then
            If Not TryGetSalesTaxItem(journalLine.TaxCode, taxCode) Then
                UploadResults.AddError(sheetName, 3005, "TAX_CODE_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_TaxCode, journalLine.TaxCode))
            End If
        End If

        Dim taxAccount As TaxAcct = Nothing
        If Not String.IsNullOrWhiteSpace(journalLine.TaxAccount) Then
            If Not TryGetTaxAccount(journalLine.TaxAccount, taxAccount) Then
                UploadResults.AddError(sheetName, 3006, "TAX_ACCOUNT_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_TaxAccount, journalLine.TaxAccount))
            End If
        End If

        Dim employee As Employee = Nothing
        If Not String.IsNullOrWhiteSpace(journalLine.Employee) Then
            If Not TryGetEmployee(journalLine.Employee, journalLine.EmployeeType, employee) Then
                UploadResults.AddError(sheetName, 3007, "EMPLOYEE_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Employee, journalLine.Employee))
            End If
        End If

        Dim customSegmentFieldRefs As IEnumerable(Of CustomSegmentFieldRef) = GetCustomSegmentFieldRefs(journalLine.CustomSegments, sheetName)

        ' Add Line
        Dim netsuiteJournalLine As New JournalEntryLine() With {
            .memo = journalLine.Memo
        }

        If journalLine.Debit.HasValue Then
            netsuiteJournalLine.debit = journalLine.Debit.Value
            netsuiteJournalLine.debitSpecified = True
        End If

        If journalLine.Credit.HasValue Then
            netsuiteJournalLine.credit = journalLine.Credit.Value
            netsuiteJournalLine.creditSpecified = True
        End If

        ' Value overrides Debit and Credit: it is written as a debit and any credit is dropped, so
        ' a signed Value carries direction. For example, lines with Value 100 and Value -100 sum
        ' to zero in ValidateJournalLines.
        If journalLine.Value.HasValue Then
            netsuiteJournalLine.debit = journalLine.Value.Value
            netsuiteJournalLine.debitSpecified = True
            netsuiteJournalLine.creditSpecified = False
        End If

        If journalLine.TaxAmount.HasValue Then
            netsuiteJournalLine.tax1Amt = journalLine.TaxAmount.Value
            netsuiteJournalLine.tax1AmtSpecified = True
        End If

        If account IsNot Nothing Then
            netsuiteJournalLine.account = SuiteTalkFactory.NewRecordRef(account.internalId, account.acctName, RecordType.account)
        End If

        If classification IsNot Nothing Then
            netsuiteJournalLine.[class] = SuiteTalkFactory.NewRecordRef(classification.internalId, classification.name, RecordType.classification)
        End If

        If department IsNot Nothing Then
            netsuiteJournalLine.department = SuiteTalkFactory.NewRecordRef(department.internalId, department.name, RecordType.department)
        End If

        If location IsNot Nothing Then
            netsuiteJournalLine.location = SuiteTalkFactory.NewRecordRef(location.internalId, location.name, RecordType.location)
        End If

        If taxCode IsNot Nothing Then
            netsuiteJournalLine.taxCode = SuiteTalkFactory.NewRecordRef(taxCode.internalId, taxCode.name, RecordType.salesTaxItem)
        End If

        If taxAccount IsNot Nothing Then
            netsuiteJournalLine.tax1Acct = SuiteTalkFactory.NewRecordRef(taxAccount.internalId, taxAccount.name, RecordType.taxAcct)
        End If

        If employee IsNot Nothing Then
            netsuiteJournalLine.entity = SuiteTalkFactory.NewRecordRef(employee.internalId, employee.entityId, RecordType.employee)
        End If

        If journalLine.StartDate.HasValue Then
            netsuiteJournalLine.startDate = journalLine.StartDate.Value
            netsuiteJournalLine.startDateSpecified = True
        End If

        If journalLine.EndDate.HasValue Then
            netsuiteJournalLine.endDate = journalLine.EndDate.Value
            netsuiteJournalLine.endDateSpecified = True
        End If

        If Not String.IsNullOrWhiteSpace(journalLine.Memo) Then
            netsuiteJournalLine.memo = journalLine.Memo
        End If

        ' Add Custom Segments
        If customSegmentFieldRefs.Count() > 0

            ' The line's custom field list is set only when segment references exist and stays
            ' unset otherwise.
            Dim cfrList As New List(Of CustomFieldRef)()
            For Each cfr In customSegmentFieldRefs
                cfrList.Add(cfr.ToCustomFieldRef())
            Next
            netsuiteJournalLine.customFieldList = cfrList.ToArray()

        End If

        Return netsuiteJournalLine
    End Function

End Class
