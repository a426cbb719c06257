' Uploads spreadsheet budget rows to NetSuite through SuiteTalk, turning each row into one period
' amount on a Budget record identified by year, subsidiary, category, account and the other
' dimensions. Upload logs in and checks budget categories, and when enabled it preloads existing
' budgets into the base class's Budgets cache. It then handles rows sheet by sheet: GetBudgetBatch
' resolves each row's period and budget and writes the amount into one of 24 period slots, and
' UploadBudgetBatch adds new budgets and updates existing ones. Rows that share a key are merged
' into one Budget object through a dictionary that lasts for the whole run, so several rows fill
' different periods of the same record. Lookup failures are recorded in UploadResults instead of
' thrown, and once any error exists no further budgets are created or uploaded.
Imports Fenmetia.Insight.NetSuite.WebServices

Public NotInheritable Class BudgetUploadManager
    Inherits UploadManager

    ''' <summary>
    ''' Projected budget count for the sheet being prepared; set just before GetBudgetBatch and
    ''' reported through OnPrepared afterwards.
    ''' </summary>
    Private _itemCount As Integer
    ''' <summary>
    ''' Budget keys whose budget could not be resolved or created during the current Upload call, so
    ''' later rows with the same key are skipped without repeating lookups or errors; cleared at the
    ''' start of each Upload.
    ''' </summary>
    Private _invalidKeys As New List(Of String)

    Public Sub New(netsuiteService As INetSuiteService, connectionString As String, Optional customSegmentRepository As CustomSegmentRepository = Nothing)
        MyBase.New(netsuiteService, connectionString, customSegmentRepository)
    End Sub

    ''' <summary>
    ''' Resets results, the base caches and the invalid-key list first, so each call starts clean
    ''' even when the manager is reused. A null or empty input returns the reset results without
    ''' logging in. Logout runs in the Finally block, so it also runs after a failed login or an
    ''' exception from preparation, and the exception still propagates to the caller.
    ''' </summary>
    Public Function Upload(budgetUploads As IEnumerable(Of BudgetUpload)) As UploadResults
        UploadResults.Reset()
        ClearCaches()
        _invalidKeys.Clear()

        If budgetUploads Is Nothing OrElse budgetUploads.Count = 0 Then Return UploadResults

        Try
            Dim isCancelled As Boolean = False
            ' When Login returns False, isCancelled stays False and the empty or partial results
            ' are returned without the cancelled flag.
            If Login() Then
                isCancelled = PrepareAndUploadBudgets(budgetUploads)
            End If
            If isCancelled Then
                UploadResults.IsCancelled = True
                OnCancelled(EventArgs.Empty)
            End If
        Finally
            Service.Logout()
        End Try
        Return UploadResults
    End Function

    ''' <summary>
    ''' Decides whether rows may omit a budget category. Reading BudgetCategories sets
    ''' HasMultipleBudgets when it succeeds, and that flag later controls whether preload searches
    ''' filter by category. Example: with 10 rows, 3 of them without a category and 2 categories
    ''' returned, the method throws Budget_Category_Missing. If the category read throws and all 10
    ''' rows lack a category, the exception is swallowed and HasMultipleBudgets keeps its previous
    ''' value.
    ''' </summary>
    Private Sub ValidateBudgetCategories(budgetUploads As IEnumerable(Of BudgetUpload))
        Dim missingCategoryUploadCount = budgetUploads.Count(Function(item) String.IsNullOrWhiteSpace(item.CategoryName))
        Dim budgetCategories As Record() = Nothing
        Try
            budgetCategories = Me.BudgetCategories
            Me.HasMultipleBudgets = True
        Catch ex As Exception
            ' The failure is tolerated only when no row names a category, because then no category
            ' lookup will be needed.
            If missingCategoryUploadCount < budgetUploads.Count Then Throw
        End Try

        If budgetCategories IsNot Nothing AndAlso budgetCategories.Count > 0 AndAlso missingCategoryUploadCount > 0 Then
            Throw New Exception(My.Resources.Messages.Budget_Category_Missing)
        End If
    End Sub

    ''' <summary>
    ''' Turns one sheet's rows into budget records. Each row's period slot is written onto a Budget
    ''' shared through budgetCache, which is passed in from PrepareAndUploadBudgets and kept across
    ''' all sheets of the run. Rows with no period name, or with a period that cannot be resolved,
    ''' contribute nothing. On cancellation the returned batch is empty.
    ''' </summary>
    Private Function GetBudgetBatch(budgetCache As Dictionary(Of String, Budget), budgetUploads As IEnumerable(Of BudgetUpload), progressEventArgs As ProgressChangedEventArgs) As UploadBatch(Of Budget)
        Dim budgetBatch = New List(Of Budget)

        Dim batchName = budgetUploads.First().SheetName

        Dim reportInterval = budgetUploads.Count \ progressEventArgs.ItemCount
        Dim itemCount = 0
        For Each budgetUpload In budgetUploads

            Dim period As Period = Nothing
            ' An empty PeriodName skips the lookup without an error, while a name that does not
            ' resolve records PERIOD_NOT_FOUND; in both cases period stays Nothing and the row is
            ' dropped below.
            If Not String.IsNullOrEmpty(budgetUpload.PeriodName) AndAlso Not TryGetPeriod(budgetUpload.PeriodName, budgetUpload.SubsidiaryName, period) Then

                UploadResults.AddError(budgetUpload.SheetName, 3010, "PERIOD_NOT_FOUND", String.Format(My.Resources.Messages.Period_Not_Found, budgetUpload.PeriodName))

            End If

            If period IsNot Nothing Then
                Dim budgetKey = budgetUpload.GetBudgetKey(period)
                ' A key already known to fail is skipped outright, so a bad account on the first
                ' of 12 monthly rows produces one error rather than twelve.
                If Not _invalidKeys.Contains(budgetKey) Then

                    Dim budget = GetBudgetFromCache(budgetCache, budgetKey)
                    ' A cache miss means this is the first row for the key in this run. Because
                    ' the cache spans sheets, a key first met on an earlier sheet returns that
                    ' sheet's object, carrying the amounts already written to it.
                    If budget Is Nothing Then
                        budget = GetOrCreateBudget(budgetUpload, period)
                        If budget Is Nothing Then
                            _invalidKeys.Add(budgetKey)
                        Else
                            AddBudgetToCache(budgetCache, budgetKey, budget)
                        End If
                        If budget IsNot Nothing Then
                            ' ItemIndex counts resolved budgets, not rows, which matches the
                            ' ProgressChangedEventArgs total taken from PredictBudgetCount.
                            ' Progress is still raised for failed keys so listeners can see
                            ' activity and request cancellation.
                            progressEventArgs.ItemIndex += 1
                        End If
                        OnPreparationProgressChanged(progressEventArgs)
                    End If

                    If budget IsNot Nothing Then
                        ' Several rows share one Budget object, so this check keeps each record in
                        ' the batch once.
                        If Not budgetBatch.Contains(budget) Then
                            budgetBatch.Add(budget)
                        End If

                        ' A null cell value is written as 0, which WriteBudgetValue turns into a
                        ' null-field entry rather than a specified amount.
                        Dim budgetAmount As Double = If(budgetUpload.Value, 0)
                        WriteBudgetValue(budget, period.BudgetIndex, budgetAmount)

                    End If
                End If
            End If

            ' The cancel flag is set by a progress listener, so it is checked after each row;
            ' clearing the batch makes sure no partly prepared budgets reach upload.
            If progressEventArgs.Cancel Then
                budgetBatch.Clear()
                Exit For
            End If

            itemCount += 1
        Next
        OnPreparationProgressComplete(New ProgressCompleteEventArgs(batchName))

        ' New budgets whose 24 amounts are all zero are dropped, since adding them would send
        ' nothing. Existing budgets are kept even when all zero, because their nullFieldList
        ' entries are what clears the stored amounts on update.
        budgetBatch = budgetBatch.Where(Function(item) item.internalId IsNot Nothing OrElse Not IsZeroValueBudget(item)).ToList()
        Return New UploadBatch(Of Budget)(batchName, budgetBatch)
    End Function

    ''' <summary>
    ''' Returns True only when every one of the 24 period amounts is exactly zero; one non-zero slot
    ''' makes the budget worth sending.
    ''' </summary>
    Private Function IsZeroValueBudget(budget As Budget) As Boolean
        If budget.periodAmount1 <> 0 Then Return False
        If budget.periodAmount2 <> 0 Then Return False
        If budget.periodAmount3 <> 0 Then Return False
        If budget.periodAmount4 <> 0 Then Return False
        If budget.periodAmount5 <> 0 Then Return False
        If budget.periodAmount6 <> 0 Then Return False
        If budget.periodAmount7 <> 0 Then Return False
        If budget.periodAmount8 <> 0 Then Return False
        If budget.periodAmount9 <> 0 Then Return False
        If budget.periodAmount10 <> 0 Then Return False
        If budget.periodAmount11 <> 0 Then Return False
        If budget.periodAmount12 <> 0 Then Return False
        If budget.periodAmount13 <> 0 Then Return False
        If budget.periodAmount14 <> 0 Then Return False
        If budget.periodAmount15 <> 0 Then Return False
        If budget.periodAmount16 <> 0 Then Return False
        If budget.periodAmount17 <> 0 Then Return False
        If budget.periodAmount18 <> 0 Then Return False
        If budget.periodAmount19 <> 0 Then Return False
        If budget.periodAmount20 <> 0 Then Return False
        If budget.periodAmount21 <> 0 Then Return False
        If budget.periodAmount22 <> 0 Then Return False
        If budget.periodAmount23 <> 0 Then Return False
        If budget.periodAmount24 <> 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing on a miss, which GetBudgetBatch treats as the signal to resolve or create
    ''' the budget.
    ''' </summary>
    Private Function GetBudgetFromCache(budgetCache As Dictionary(Of String, Budget), budgetKey As String) As Budget
        Dim result As Budget = Nothing
        If budgetCache.ContainsKey(budgetKey) Then
            result = budgetCache(budgetKey)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key; the only caller adds just after a cache miss for
    ''' the same key, so the key is new.
    ''' </summary>
    Private Sub AddBudgetToCache(budgetCache As Dictionary(Of String, Budget), budgetKey As String, budget As Budget)
        budgetCache.Add(budgetKey, budget)
    End Sub

    ''' <summary>
    ''' Drives the per-sheet prepare-then-upload cycle and returns True when a listener cancelled at
    ''' any stage. Rows are grouped by SheetName so each sheet becomes its own batch with its own
    ''' preparing, progress and upload events.
    ''' </summary>
    Private Function PrepareAndUploadBudgets(budgetUploads As IEnumerable(Of BudgetUpload)) As Boolean

        Trace.WriteLine($"BudgetUpload Record Count: {budgetUploads.Count()}")

        Dim budgetCache As New Dictionary(Of String, Budget)
        Dim buf = New Stopwatch()
        buf.Start()

        Dim budgetGroups As IEnumerable(Of IGrouping(Of String, BudgetUpload)) = budgetUploads.GroupBy(Function(budgetUpload) budgetUpload.SheetName)

        Dim totalGroups = budgetGroups.Count
        Dim currentGroup = 0
        Dim isCancelled = False

        ' Runs before preloading because it sets HasMultipleBudgets, which the preload search
        ' reads to decide whether to filter by category. It may throw, ending the run before any
        ' sheet is prepared.
        ValidateBudgetCategories(budgetUploads)

        ' With preload on, TryGetBudget trusts the Budgets cache and never searches the server per
        ' budget, so the preload must finish before the first sheet is prepared.
        If AppSettingsHelpers.EnableBudgetUploadPreload Then
            PreloadAccounts()
            PreloadBudgets(budgetUploads)
        End If

        For Each budgetGroup In budgetGroups

            currentGroup += 1

            Dim batchName = budgetGroup.First().SheetName

            Dim preparingEventArgs As New PreparingEventArgs(batchName, currentGroup, totalGroups)
            OnPreparing(preparingEventArgs)

            If preparingEventArgs.Cancel Then
                isCancelled = True
                Exit For
            End If

            ' The prediction only sizes the progress total; the batch may end up smaller when
            ' lookups fail or amounts are zero.
            Dim projectedBudgetCount = PredictBudgetCount(budgetGroup)
            _itemCount = projectedBudgetCount
            Dim progressEventArgs As New ProgressChangedEventArgs(0, projectedBudgetCount, batchName, currentGroup, totalGroups)

            Dim batch As UploadBatch(Of Budget) = GetBudgetBatch(budgetCache, budgetGroup, progressEventArgs)

            OnPrepared(New CompletedEventArgs(_itemCount))

            If progressEventArgs.Cancel Then
                isCancelled = True
                Exit For
            End If

            ' TotalErrorCount covers the whole run because results are reset only in Upload. After
            ' an error on one sheet, later sheets are still prepared so their errors are reported,
            ' but none of them is uploaded.
            If UploadResults.TotalErrorCount = 0 Then
                isCancelled = UploadBudgetBatch(batch)
            End If

            If isCancelled Then Exit For
        Next

        budgetCache.Clear()

        buf.Stop()

        Return isCancelled

    End Function

    ''' <summary>
    ''' Splits the batch by internalId: records without one were built by NewBudget and are added,
    ''' while records with one came from the server and are updated. Additions go first, and updates
    ''' are skipped if the add pass reports cancellation. The returned flag is the cancel result of
    ''' the last pass that ran.
    ''' </summary>
    Private Function UploadBudgetBatch(budgetBatch As UploadBatch(Of Budget)) As Boolean
        Dim buf = New Stopwatch()
        buf.Start()
        OnUploading(New UploadingEventArgs(budgetBatch.SheetName))

        Dim newRecords = budgetBatch.Records.Where(Function(budget) budget.internalId Is Nothing).ToArray()
        Dim existingRecords = budgetBatch.Records.Where(Function(budget) budget.internalId IsNot Nothing).ToArray()


        Dim totalNewRecords = newRecords.Count
        Dim totalExistingRecords = existingRecords.Count

        Dim isCancelled As Boolean = False

        isCancelled = UploadRecords(newRecords, UploadManager.UploadType.Add, budgetBatch.SheetName)

        If Not isCancelled Then
            isCancelled = UploadRecords(existingRecords, UploadManager.UploadType.Update, budgetBatch.SheetName)
        End If

        OnUploaded(New UploadedEventArgs(budgetBatch.SheetName))

        buf.Stop()
        Return isCancelled
    End Function

    ''' <summary>
    ''' Resolves every dimension named on the row. Each lookup failure is recorded and the method
    ''' carries on, so all of a row's problems appear in one run. A budget is found or built only
    ''' when the results hold no errors at all, counting earlier rows and sheets. Otherwise it
    ''' returns Nothing and the caller marks the key invalid.
    ''' </summary>
    Private Function GetOrCreateBudget(budgetUpload As BudgetUpload, period As Period) As Budget
        Dim result As Budget = Nothing
        Dim sheetName = budgetUpload.SheetName

        Dim account As Account = Nothing
        ' An account code, even a blank-looking one, takes precedence over the name; the name is
        ' used only when the code is null or empty.
        If Not String.IsNullOrEmpty(budgetUpload.AccountCode) Then
            If Not TryGetAccountByNumber(budgetUpload.AccountCode, account) Then
                UploadResults.AddError(sheetName, 3000, "ACCOUNT_NOT_FOUND", String.Format(My.Resources.Messages.Account_Number_Not_Found, budgetUpload.AccountCode))
            End If
        ElseIf Not String.IsNullOrWhiteSpace(budgetUpload.AccountName) Then
            If Not TryGetAccountByName(budgetUpload.AccountName, account) Then
                UploadResults.AddError(sheetName, 3000, "ACCOUNT_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Account, budgetUpload.AccountName))
            End If
        End If

        Dim subsidiary As Subsidiary = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.SubsidiaryName) Then
            If Not TryGetSubsidiary(budgetUpload.SubsidiaryName, subsidiary) Then
                UploadResults.AddError(sheetName, 3001, "SUBSIDIARY_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Subsidiary, budgetUpload.SubsidiaryName))
            End If
        End If

        Dim classification As Classification = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.ClassName) Then
            If Not TryGetClassification(budgetUpload.ClassName, classification) Then
                UploadResults.AddError(sheetName, 3002, "CLASS_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Class, budgetUpload.ClassName))
            End If
        End If

        Dim department As Department = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.DepartmentName) Then
            If Not TryGetDepartment(budgetUpload.DepartmentName, department) Then
                UploadResults.AddError(sheetName, 3003, "DEPARTMENT_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Department, budgetUpload.DepartmentName))
            End If
        End If

        Dim location As Location = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.LocationName) Then
            If Not TryGetLocation(budgetUpload.LocationName, location) Then
                UploadResults.AddError(sheetName, 3003, "LOCATION_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Location, budgetUpload.LocationName))
            End If
        End If

        Dim customerRef As RecordRef = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.CustomerName) Then
            If Not TryGetCustomer(budgetUpload.CustomerName, customerRef) Then
                UploadResults.AddError(sheetName, 3003, "CUSTOMER_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Customer, budgetUpload.CustomerName))
            End If
        End If

        Dim jobRef As RecordRef = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.JobName) Then
            If Not TryGetJob(budgetUpload.JobName, jobRef) Then
                UploadResults.AddError(sheetName, 3003, "JOB_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Job, budgetUpload.JobName))
            End If
        End If

        Dim category As BudgetCategory = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.CategoryName) Then
            If Not TryGetBudgetCategory(budgetUpload.CategoryName, category) Then
                UploadResults.AddError(sheetName, 3004, "BUDGETCATEGORY_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Budget_Category, budgetUpload.CategoryName))
            End If
        End If

        Dim itemRef As RecordRef = Nothing
        If Not String.IsNullOrWhiteSpace(budgetUpload.ItemName) Then
            If Not TryGetItem(budgetUpload.ItemName, itemRef) Then
                UploadResults.AddError(sheetName, 3005, "ITEM_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Item, budgetUpload.ItemName))
            End If
        End If
        Dim customSegmentFieldRefs As New List(Of CustomSegmentFieldRef)
        ' A segment whose definition is missing records an error. A segment with a blank value is
        ' skipped without an error, so the budget is keyed and searched without it.
        If budgetUpload.CustomSegments.Count > 0 Then

            For Each customSegment In budgetUpload.CustomSegments
                Dim customField As CustomFieldInfo = Nothing
                If Not TryGetCustomSegment(customSegment, customField) Then
                    Me.UploadResults.AddError(sheetName, 3010, "CUSTOMSEGMENT_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_CustomSegment, customSegment.Name))
                Else
                    Dim customRecord As CustomRecord = Nothing
                    If Not String.IsNullOrWhiteSpace(customSegment.Value) Then
                        If Not TryGetCustomRecord(customField, customSegment.Value, customRecord) Then
                            Me.UploadResults.AddError(sheetName, 3011, "CUSTOMSEGMENT_VALUE_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_CustomSegmentValue, customSegment.Value))
                        Else
                            ' The resulting refs feed both the budget key and the search filter,
                            ' so their order follows the row's CustomSegments order.
                            customSegmentFieldRefs.Add(New CustomSegmentFieldRef(customField.InternalId, customRecord.internalId, CustomizationFieldType._freeFormText))
                        End If
                    End If
                End If
            Next
        End If

        ' If TryGetBudget finds no existing record, either in the preloaded cache or through a
        ' server search, a new unsaved budget without an internalId is built.
        If period IsNot Nothing AndAlso UploadResults.TotalErrorCount = 0 Then
            If Not TryGetBudget(period, subsidiary, category, account, department, classification, location, customerRef, jobRef, itemRef, customSegmentFieldRefs, result) Then
                result = NewBudget(period, subsidiary, category, account, department, classification, location, customerRef, jobRef, itemRef, customSegmentFieldRefs)
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' The null-field entry and the amount are written together so both stay consistent for the
    ''' same slot.
    ''' </summary>
    Private Sub WriteBudgetValue(budget As Budget, budgetIndex As Integer, budgetAmount As Double)
        SetNullField(budget, budgetIndex, budgetAmount)
        SetPeriodAmount(budget, budgetIndex, budgetAmount)
    End Sub

    ''' <summary>
    ''' Keeps "periodAmountN" in the budget's nullFieldList exactly when the amount is zero, which
    ''' asks SuiteTalk to clear that field. Example: index 3 with amount 0 adds "periodAmount3"; a
    ''' later row writing 150 to index 3 removes it again. The array is rebuilt from a copied list
    ''' and reassigned, since arrays cannot grow in place.
    ''' </summary>
    Private Sub SetNullField(budget As Budget, budgetIndex As Integer, budgetAmount As Double)
        Dim nullFields = GetNullFields(budget)
        Dim fieldName As String = "periodAmount" & budgetIndex

        If budgetAmount = 0 Then
            If Not nullFields.Contains(fieldName) Then nullFields.Add(fieldName)
        ElseIf nullFields.Contains(fieldName) Then
            nullFields.Remove(fieldName)
        End If
        budget.nullFieldList = nullFields.ToArray()
    End Sub

    ''' <summary>
    ''' Returns an editable copy of the current list, or an empty list when the budget has none yet.
    ''' </summary>
    Private Function GetNullFields(budget As Budget) As List(Of String)
        Dim nullFields As New List(Of String)
        If budget.nullFieldList IsNot Nothing Then
            nullFields = budget.nullFieldList.ToList()
        End If
        Return nullFields
    End Function

    ''' <summary>
    ''' Sets the amount slot chosen by the period's BudgetIndex and marks it specified only when it
    ''' is non-zero. A zero is therefore left out of the serialized amounts and is sent through
    ''' nullFieldList instead. Indexes outside 1 to 24 throw IndexOutOfRangeException, which ends
    ''' the run.
    ''' </summary>
    Private Sub SetPeriodAmount(budget As Budget, budgetIndex As Integer, budgetAmount As Double)
        Dim isSpecified As Boolean = (budgetAmount <> 0)

        Select Case budgetIndex
            Case 1
                budget.periodAmount1 = budgetAmount
                budget.periodAmount1Specified = isSpecified
            Case 2
                budget.periodAmount2 = budgetAmount
                budget.periodAmount2Specified = isSpecified
            Case 3
                budget.periodAmount3 = budgetAmount
                budget.periodAmount3Specified = isSpecified
            Case 4
                budget.periodAmount4 = budgetAmount
                budget.periodAmount4Specified = isSpecified
            Case 5
                budget.periodAmount5 = budgetAmount
                budget.periodAmount5Specified = isSpecified
            Case 6
                budget.periodAmount6 = budgetAmount
                budget.periodAmount6Specified = isSpecified
            Case 7
                budget.periodAmount7 = budgetAmount
                budget.periodAmount7Specified = isSpecified
            Case 8
                budget.periodAmount8 = budgetAmount
                budget.periodAmount8Specified = isSpecified
            Case 9
                budget.periodAmount9 = budgetAmount
                budget.periodAmount9Specified = isSpecified
            Case 10
                budget.periodAmount10 = budgetAmount
                budget.periodAmount10Specified = isSpecified
            Case 11
                budget.periodAmount11 = budgetAmount
                budget.periodAmount11Specified = isSpecified
            Case 12
                budget.periodAmount12 = budgetAmount
                budget.periodAmount12Specified = isSpecified
            Case 13
                budget.periodAmount13 = budgetAmount
                budget.periodAmount13Specified = isSpecified
            Case 14
                budget.periodAmount14 = budgetAmount
                budget.periodAmount14Specified = isSpecified
            Case 15
                budget.periodAmount15 = budgetAmount
                budget.periodAmount15Specified = isSpecified
            Case 16
                budget.periodAmount16 = budgetAmount
                budget.periodAmount16Specified = isSpecified
            Case 17
                budget.periodAmount17 = budgetAmount
                budget.periodAmount17Specified = isSpecified
            Case 18
                budget.periodAmount18 = budgetAmount
                budget.periodAmount18Specified = isSpecified
            Case 19
                budget.periodAmount19 = budgetAmount
                budget.periodAmount19Specified = isSpecified
            Case 20
                budget.periodAmount20 = budgetAmount
                budget.periodAmount20Specified = isSpecified
            Case 21
                budget.periodAmount21 = budgetAmount
                budget.periodAmount21Specified = isSpecified
            Case 22
                budget.periodAmount22 = budgetAmount
                budget.periodAmount22Specified = isSpecified
            Case 23
                budget.periodAmount23 = budgetAmount
                budget.periodAmount23Specified = isSpecified
            Case 24
                budget.periodAmount24 = budgetAmount
                budget.periodAmount24Specified = isSpecified
            Case Else
                Throw New IndexOutOfRangeException($"Budget Index {budgetIndex} Not Found")
        End Select
    End Sub

    ''' <summary>
    ''' Estimates how many distinct budgets a sheet will produce by counting unique combinations of
    ''' the dimension names, the period's fiscal year and the concatenated segment names and values.
    ''' Example: 12 monthly rows for one account in one year count as 1. A period that GetPeriod
    ''' cannot resolve groups under a Nothing year.
    ''' </summary>
    Private Function PredictBudgetCount(budgetUploads As IEnumerable(Of BudgetUpload)) As Integer
        Return (From budgetUpload In budgetUploads
                Group By budgetUpload.AccountCode,
                    budgetUpload.AccountName,
                    budgetUpload.CategoryName,
                    budgetUpload.ClassName,
                    budgetUpload.CustomerName,
                    budgetUpload.DepartmentName,
                    budgetUpload.LocationName,
                    YearPeriodName = GetPeriod(budgetUpload.PeriodName, budgetUpload.SubsidiaryName)?.YearPeriodName,
                    budgetUpload.SubsidiaryName,
                    budgetUpload.JobName,
                    budgetUpload.ItemName,
                    customSegments = String.Join("", budgetUpload.CustomSegments.Select(Function(cs) cs.Name & cs.Value))
                Into predictedBudgets = Group
                Select predictedBudgets).Count()
    End Function

    ''' <summary>
    ''' Gathers the internal ids of the distinct years, and of the categories when
    ''' HasMultipleBudgets is set, across all rows, so one preload search can cover the whole
    ''' upload. Rows are deduplicated by subsidiary, period, category and sheet first, to avoid
    ''' repeating the same lookups.
    ''' </summary>
    Private Function NewSearchMultiSelectFieldBuilder(budgetUploads As IEnumerable(Of BudgetUpload)) As SearchMultiSelectFieldBuilder
        Dim searchMultiSelectBuilder As New SearchMultiSelectFieldBuilder

        Dim groupedBudgets =
            From budgetUpload In budgetUploads
            Group budgetUpload By budgetUpload.SubsidiaryName, budgetUpload.PeriodName, budgetUpload.CategoryName, budgetUpload.SheetName
            Into Group
            Select SubsidiaryName, PeriodName, CategoryName, SheetName

        For Each groupedBudget In groupedBudgets

            Dim period As Period = Nothing
            If TryGetPeriod(groupedBudget.PeriodName, groupedBudget.SubsidiaryName, period) Then
                searchMultiSelectBuilder.AddSelectFieldInternalId(period.YearPeriodId, SearchMultiSelectFieldBuilder.SelectFieldType.Year)
            ElseIf Not String.IsNullOrEmpty(groupedBudget.PeriodName) Then
                Me.UploadResults.AddError(groupedBudget.SheetName, 3010, "PERIOD_NOT_FOUND", String.Format(My.Resources.Messages.Period_Not_Found, groupedBudget.PeriodName))
            End If
            Dim category As BudgetCategory = Nothing
            If Me.HasMultipleBudgets Then
                If Not String.IsNullOrWhiteSpace(groupedBudget.CategoryName) Then
                    If TryGetBudgetCategory(groupedBudget.CategoryName, category) Then
                        searchMultiSelectBuilder.AddSelectFieldInternalId(category.internalId, SearchMultiSelectFieldBuilder.SelectFieldType.Category)
                    Else
                        Me.UploadResults.AddError(groupedBudget.SheetName, 3004, "BUDGETCATEGORY_NOT_FOUND", String.Format(My.Resources.Messages.Unable_To_Retrieve_Budget_Category, groupedBudget.CategoryName))
                    End If
                End If
            End If
        Next
        Return searchMultiSelectBuilder
    End Function

    ''' <summary>
    ''' Fetches every budget matching the collected years, the categories when HasMultipleBudgets is
    ''' set, and accounting book internal id 1 with one SearchAll call. It stores them in the base
    ''' Budgets cache under the same key format TryGetBudget builds, so later rows find existing
    ''' budgets without a search each.
    ''' </summary>
    Protected Sub PreloadBudgets(budgetUploads As IEnumerable(Of BudgetUpload))
        Dim budgetSearch As New BudgetSearch
        Dim budgetSearchBasic As New BudgetSearchBasic
        Dim searchMultiSelectBuilder = NewSearchMultiSelectFieldBuilder(budgetUploads)
        budgetSearchBasic.year = searchMultiSelectBuilder.CreateSearchMultiSelectField(SearchMultiSelectFieldBuilder.SelectFieldType.Year)
        If HasMultipleBudgets Then
            budgetSearchBasic.category = searchMultiSelectBuilder.CreateSearchMultiSelectField(SearchMultiSelectFieldBuilder.SelectFieldType.Category)
        End If
        Dim recordRef = New RecordRef() With {
                .internalId = 1
            }
        budgetSearchBasic.accountingBook = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {recordRef}, SearchMultiSelectFieldOperator.anyOf)
        budgetSearch.basic = budgetSearchBasic
        Dim searchResult = Service.SearchAll(budgetSearch)
        If searchResult.status.isSuccess Then
            AddBudgetsToCache(searchResult.recordList.Cast(Of Budget))
        Else
            ' A failed preload is traced and then throws, which aborts the whole upload, so
            ' budgets it would have found are never treated as new.
            Trace.WriteLine($"Preload budget search failed: {searchResult.status.statusDetail.First().message}, Page Index: {searchResult.pageIndex}, Total Records:{searchResult.totalRecords}, SearchId: {searchResult.searchId}")
            Throw New NetSuiteException(searchResult.status.statusDetail.First().message)
        End If
    End Sub

    ''' <summary>
    ''' When two fetched budgets produce the same key, the first one kept wins and later ones are
    ''' ignored.
    ''' </summary>
    Private Sub AddBudgetsToCache(budgets As IEnumerable(Of Budget))
        For Each budget In budgets
            Dim key = NewBudgetKey(budget)
            If Not Me.Budgets.ContainsKey(key) Then
                Me.Budgets.Add(key, budget)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the lookup key for a budget fetched from the server. Custom segments become field id
    ''' followed by value id, matching what TryGetBudget produces from row data. The customer field
    ''' is passed for both customer and job because a stored budget carries either one in that
    ''' field, and the key takes whichever is present.
    ''' </summary>
    Private Function NewBudgetKey(budget As Budget) As String
        If budget.account IsNot Nothing Then
            Dim budgetAccount As Account = Nothing
            If Me.AccountsById.TryGetValue(CInt(budget.account.internalId), budgetAccount) Then
                Dim bar = budgetAccount.internalId
            End If
        End If
        Dim customFields() As String = {}
        If budget.customFieldList IsNot Nothing Then
            ' Only select-type custom fields are taken, because custom segments are the only
            ' custom fields that enter the key.
            customFields = budget.customFieldList.OfType(Of SelectCustomFieldRef).Select(Function(cfl) String.Format("{0}{1}", cfl.internalId, cfl.value?.internalId)).ToArray()
        End If
        Return NewBudgetKey(budget.year?.internalId, budget.subsidiary?.internalId,
                            budget.category?.internalId,
                            budget.account?.internalId,
                            budget.department?.internalId,
                            budget.class?.internalId,
                            budget.location?.internalId,
                            budget.customer?.internalId,
                            budget.customer?.internalId,
                            budget.item?.internalId,
                            customFields)
    End Function

    ''' <summary>
    ''' Joins the ids in a fixed order, with null parts left empty: subsidiary, category, year,
    ''' account, department, class, location, customer-or-job, item, then segments. Example:
    ''' subsidiary "1", year "20", account "5" and nothing else gives "1||20|5||||||". Customer wins
    ''' over job when both are present.
    ''' </summary>
    Private Function NewBudgetKey(yearId As String, subId As String, catId As String, acctId As String, depId As String, classId As String, locId As String, custId As String, jobId As String, itemId As String, customSegmentIds As IEnumerable(Of String)) As String
        Return $"{subId}|" & $"{catId}|" & $"{yearId}|" & $"{acctId}|" & $"{depId}|" & $"{classId}|" & $"{locId}|" & $"{If(custId, jobId)}|" & $"{itemId}|" & $"{String.Join("|", customSegmentIds)}"
    End Function

    ''' <summary>
    ''' Looks up an existing budget for the resolved dimensions. It checks the Budgets cache first
    ''' and searches the server only when preload is off, because with preload on a cache miss
    ''' already means no such budget exists. On a hit it clears every Specified flag, so only the
    ''' slots later written by WriteBudgetValue are sent on update. Returns False when nothing is
    ''' found.
    ''' </summary>
    Private Function TryGetBudget(yearPeriod As Period, subsidiary As Subsidiary, category As BudgetCategory, account As Account, department As Department, classification As Classification, location As Location, customerRef As RecordRef, jobRef As RecordRef, itemRef As RecordRef, customSegmentFieldRefs As IEnumerable(Of CustomSegmentFieldRef), ByRef value As Budget) As Boolean

        ' Produces field id followed by value id for each segment, the same form NewBudgetKey uses
        ' for fetched budgets, so keys from rows and from the server can match.
        Dim customSegmentKeys = customSegmentFieldRefs.Select(Function(csf) $"{csf.ToSelectCustomFieldRef().internalId}{csf.ToSelectCustomFieldRef()?.value?.internalId}")

        Dim budgetKey = NewBudgetKey(yearPeriod?.YearPeriodId,
                                     subsidiary?.internalId,
                                     category?.internalId,
                                     account?.internalId,
                                     department?.internalId,
                                     classification?.internalId,
                                     location?.internalId,
                                     customerRef?.internalId,
                                     jobRef?.internalId,
                                     itemRef?.internalId,
                                     customSegmentKeys)

        Dim budget As Budget = Nothing

        If Not Me.Budgets.TryGetValue(budgetKey, budget) Then
            If Not AppSettingsHelpers.EnableBudgetUploadPreload Then
                budget = GetBudget(yearPeriod, subsidiary, category, account, department, classification, location, customerRef, jobRef, itemRef, customSegmentFieldRefs, budget)
            End If
        End If

        If budget IsNot Nothing Then
            budget.amountSpecified = False
            budget.periodAmount1Specified = False
            budget.periodAmount2Specified = False
            budget.periodAmount3Specified = False
            budget.periodAmount4Specified = False
            budget.periodAmount5Specified = False
            budget.periodAmount6Specified = False
            budget.periodAmount7Specified = False
            budget.periodAmount8Specified = False
            budget.periodAmount9Specified = False
            budget.periodAmount10Specified = False
            budget.periodAmount11Specified = False
            budget.periodAmount12Specified = False
            budget.periodAmount13Specified = False
            budget.periodAmount14Specified = False
            budget.periodAmount15Specified = False
            budget.periodAmount16Specified = False
            budget.periodAmount17Specified = False
            budget.periodAmount18Specified = False
            budget.periodAmount19Specified = False
            budget.periodAmount20Specified = False
            budget.periodAmount21Specified = False
            budget.periodAmount22Specified = False
            budget.periodAmount23Specified = False
            budget.periodAmount24Specified = False

            'reset the specified fields on the object

            value = budget
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Searches the server for one budget matching the year and account plus each dimension that is
    ''' present. Because the server search may return near matches, the results are narrowed again
    ''' on the client and the first remaining record on the primary accounting book is returned.
    ''' With no results, the budget argument is returned unchanged. An unsuccessful search throws
    ''' NetSuiteException with the first status message.
    ''' </summary>
    Private Function GetBudget(yearPeriod As Period, subsidiary As Subsidiary, category As BudgetCategory, account As Account, department As Department, classification As Classification, location As Location, customerRef As RecordRef, jobRef As RecordRef, itemRef As RecordRef, customSegmentFieldRefs As IEnumerable(Of CustomSegmentFieldRef), budget As Budget) As Budget

        ' Customer and job both use the budget's customer field, so supplying both is rejected
        ' before any search is built.
        If customerRef IsNot Nothing AndAlso jobRef IsNot Nothing Then Throw New ArgumentException("Only 1 of customer or job may be provided")

        Dim budgetSearch As New BudgetSearch()
        Dim budgetSearchBasic As New BudgetSearchBasic() With {
            .year = SuiteTalkFactory.NewSearchMultiSelectField(
                New RecordRef() {
                    SuiteTalkFactory.NewRecordRef(yearPeriod.YearPeriodId, Nothing, RecordType.accountingPeriod)
                }, SearchMultiSelectFieldOperator.anyOf),
                .account = SuiteTalkFactory.NewSearchMultiSelectField(
                New RecordRef() {
                    SuiteTalkFactory.NewRecordRef(account.internalId, account.acctName, RecordType.account)
                }, SearchMultiSelectFieldOperator.anyOf)
            }

        If subsidiary IsNot Nothing Then
            Dim subsidiaryRef = SuiteTalkFactory.NewRecordRef(subsidiary.internalId, subsidiary.name, RecordType.subsidiary)
            budgetSearchBasic.subsidiary = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {subsidiaryRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If category IsNot Nothing Then
            Dim categoryRef = SuiteTalkFactory.NewRecordRef(category.internalId, category.name, RecordType.budgetCategory)
            budgetSearchBasic.category = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {categoryRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If department IsNot Nothing Then
            Dim departmentRef = SuiteTalkFactory.NewRecordRef(department.internalId, department.name, RecordType.department)
            budgetSearchBasic.department = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {departmentRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If classification IsNot Nothing Then
            Dim classRef = SuiteTalkFactory.NewRecordRef(classification.internalId, classification.name, RecordType.classification)
            budgetSearchBasic.class = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {classRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If location IsNot Nothing Then
            Dim locationRef = SuiteTalkFactory.NewRecordRef(location.internalId, location.name, RecordType.location)
            budgetSearchBasic.location = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {locationRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If customerRef IsNot Nothing Then
            budgetSearchBasic.customer = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {customerRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If jobRef IsNot Nothing Then
            ' A job is filtered through the customer field, the same field NewBudget stores it in.
            budgetSearchBasic.customer = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {jobRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If itemRef IsNot Nothing Then
            budgetSearchBasic.item = SuiteTalkFactory.NewSearchMultiSelectField(New RecordRef() {itemRef}, SearchMultiSelectFieldOperator.anyOf)
        End If

        If customSegmentFieldRefs.Count > 0 Then
            Dim customfields As New List(Of SearchCustomField)
            For Each customSegmentFieldRef In customSegmentFieldRefs
                customfields.Add(customSegmentFieldRef.ToSearchCustomFieldRef)
            Next
            budgetSearchBasic.customFieldList = customfields.ToArray()
        End If

        budgetSearch.basic = budgetSearchBasic

        Dim sr As SearchResult = Service.Search(budgetSearch)

        If Not sr.status.isSuccess Then
            Throw New NetSuiteException(sr.status.statusDetail.First().message)
        End If

        If sr IsNot Nothing AndAlso sr.recordList.Length > 0 Then
            budget = sr.recordList.OfType(Of Budget).WhereSubsidiary(subsidiary).WhereCategory(category).WhereDepartment(department).WhereClass(classification).WhereLocation(location).WhereCustomerJob(customerRef, jobRef).WhereItem(itemRef).WhereCustomSegment(customSegmentFieldRefs).WherePrimaryAccountingBook().FirstOrDefault()
        End If
        Return budget

    End Function

    ''' <summary>
    ''' Builds an unsaved budget from the resolved references, setting optional fields only when
    ''' present, so its internalId stays Nothing and UploadBudgetBatch adds it instead of updating
    ''' it. Amounts are not set here; WriteBudgetValue fills them afterwards.
    ''' </summary>
    Private Function NewBudget(yearPeriod As Period, subsidiary As Subsidiary, category As BudgetCategory, account As Account, department As Department, classification As Classification, location As Location, customerRef As RecordRef, jobRef As RecordRef, itemRef As RecordRef, customSegmentFieldRefs As IEnumerable(Of CustomSegmentFieldRef)) As Budget

        If customerRef IsNot Nothing AndAlso jobRef IsNot Nothing Then Throw New ArgumentException("Only 1 of customer or job may be provided")

        Dim budget As Budget
        Dim yearPeriodRef = SuiteTalkFactory.NewRecordRef(yearPeriod.YearPeriodId, Nothing, RecordType.accountingPeriod)
        Dim accountRef = SuiteTalkFactory.NewRecordRef(account.internalId, account.acctName, RecordType.account)

        Dim subsidiaryRef As RecordRef = Nothing
        If subsidiary IsNot Nothing Then
            subsidiaryRef = SuiteTalkFactory.NewRecordRef(subsidiary.internalId, subsidiary.name, RecordType.subsidiary)
        End If

        Dim categoryRef As RecordRef = Nothing
        If category IsNot Nothing Then
            categoryRef = SuiteTalkFactory.NewRecordRef(category.internalId, category.name, RecordType.budgetCategory)
        End If
        Dim departmentRef As RecordRef = Nothing
        If department IsNot Nothing Then
            departmentRef = SuiteTalkFactory.NewRecordRef(department.internalId, department.name, RecordType.department)
        End If

        Dim classRef As RecordRef = Nothing
        If classification IsNot Nothing Then
            classRef = SuiteTalkFactory.NewRecordRef(classification.internalId, classification.name, RecordType.classification)
        End If

        Dim locationRef As RecordRef = Nothing
        If location IsNot Nothing Then
            locationRef = SuiteTalkFactory.NewRecordRef(location.internalId, location.name, RecordType.location)
        End If

        Dim customfields As New List(Of SelectCustomFieldRef)
        If customSegmentFieldRefs.Count > 0 Then
            For Each customSegmentFieldRef In customSegmentFieldRefs
                customfields.Add(customSegmentFieldRef.ToSelectCustomFieldRef)
            Next
        End If

        budget = SuiteTalkFactory.NewBudget(subsidiaryRef, yearPeriodRef, accountRef)
        If category IsNot Nothing Then
            budget.category = categoryRef
        End If

        If department IsNot Nothing Then
            budget.department = departmentRef
        End If

        If classification IsNot Nothing Then
            budget.class = classRef
        End If

        If location IsNot Nothing Then
            budget.location = locationRef
        End If

        If customerRef IsNot Nothing Then
            budget.customer = customerRef
        End If

        ' The job reference is stored in the customer field, mirroring how GetBudget and
        ' NewBudgetKey treat jobs.
        If jobRef IsNot Nothing Then
            budget.customer = jobRef
        End If

        If itemRef IsNot Nothing Then
            budget.item = itemRef
        End If

        If customfields.Count > 0 Then
            budget.customFieldList = customfields.ToArray()
        End If

        Return budget

    End Function

End Class
