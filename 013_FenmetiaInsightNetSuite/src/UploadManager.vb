' Provides the base for uploading records to NetSuite through a SuiteTalk service. It logs in,
' turns the names and ids found in sheet values into NetSuite records or references, and sends
' prepared records in batches of twenty. Most resolvers check a dictionary cache first. On a miss
' they run a SuiteTalk search, or an ODBC query for customers and jobs, and cache the hit under
' the caller's string. Login must run before GetPeriod, because it loads the period list and the
' custom segments that later lookups read. The types declared after the class carry sheet,
' progress, completion and cancel data for event handlers.
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Polly
Imports Fenmetia.Insight.NetSuite.WebServices

''' <summary>
''' Members depend on call order. Login comes first because it fills the period list and custom
''' segments, then the resolvers, then UploadRecords. The caches last for the instance's life until
''' ClearCaches is called.
''' </summary>
Public MustInherit Class UploadManager

#Region " Private Member Declarations "

  ''' <summary>
  ''' Both are set by Login. GetPeriod queries _periodList, which is Nothing until then.
  ''' </summary>
  Private _periodManager As PeriodManager
  Private _periodList As IList(Of Period)
  Private _Budgets As New Dictionary(Of String, Budget)
  ''' <summary>
  ''' Keyed by the period name followed directly by the subsidiary name. An entry may hold Nothing
  ''' for a name that had no match.
  ''' </summary>
  Private _Periods As New Dictionary(Of String, Period)
  Private _Subsidiaries As New Dictionary(Of String, Subsidiary)
  Private _Accounts As New Dictionary(Of String, Account)
  ''' <summary>
  ''' Within this class it is filled by AddAccountsToCache, keyed by each account's internal id. The
  ''' single-account lookups add to Accounts only.
  ''' </summary>
  Private _AccountsById As New Dictionary(Of Integer, Account)
  Private _Departments As New Dictionary(Of String, Department)
  Private _Classes As New Dictionary(Of String, Classification)
  Private _Locations As New Dictionary(Of String, Location)
  ''' <summary>
  ''' Stores references rather than full item records; TryGetItem keeps only what ToRecordRef
  ''' returns.
  ''' </summary>
  Private _Items As New Dictionary(Of String, RecordRef)
  ''' <summary>
  ''' These two caches are ReadOnly fields with no property, and ClearCaches does not empty them.
  ''' </summary>
  Private ReadOnly _salesTaxItems As New Dictionary(Of String, SalesTaxItem)
  Private ReadOnly _employees As New Dictionary(Of String, Employee)
  ''' <summary>
  ''' The customer and job caches are filled from ODBC query results, not from SuiteTalk searches.
  ''' </summary>
  Private _CustomerRecordRefs As New Dictionary(Of String, WebServices.RecordRef)
  Private _JobRecordRefs As New Dictionary(Of String, WebServices.RecordRef)
  ''' <summary>
  ''' Shared by every instance. Each constructor overwrites it, so the customer and job lookups of
  ''' all instances use the string given to the most recently constructed one.
  ''' </summary>
  Private Shared _odbcConnectionString As String
  Private Shared _odbcTimeout As Integer


  ''' <summary>
  ''' Loaded on the first read of BudgetCategories or TaxAccounts through a GetAll call. Lazy keeps
  ''' the result, and an exception thrown by the loader is also kept and rethrown on every later
  ''' read.
  ''' </summary>
  Private ReadOnly _budgetCategories As Lazy(Of Record())
  Private ReadOnly _taxAccts As Lazy(Of Record())

#End Region

#Region " Protected Properties "

  ''' <summary>
  ''' These protected properties return the live dictionaries. Entries a derived class adds or
  ''' removes change what the resolvers find.
  ''' </summary>
  Protected ReadOnly Property Budgets As Dictionary(Of String, WebServices.Budget)
    Get
      Return _Budgets
    End Get
  End Property

  Protected ReadOnly Property Periods As Dictionary(Of String, Period)
    Get
      Return _Periods
    End Get
  End Property

  Protected ReadOnly Property Subsidiaries As Dictionary(Of String, Subsidiary)
    Get
      Return _Subsidiaries
    End Get
  End Property

  Protected ReadOnly Property Accounts As Dictionary(Of String, Account)
    Get
      Return _Accounts
    End Get
  End Property

  Protected ReadOnly Property AccountsById As Dictionary(Of Integer, Account)
    Get
      Return _AccountsById
    End Get
  End Property

  Protected ReadOnly Property Departments As Dictionary(Of String, Department)
    Get
      Return _Departments
    End Get
  End Property

  Protected ReadOnly Property Classes As Dictionary(Of String, Classification)
    Get
      Return _Classes
    End Get
  End Property

  Protected ReadOnly Property Locations As Dictionary(Of String, Location)
    Get
      Return _Locations
    End Get
  End Property

  Protected ReadOnly Property Items As Dictionary(Of String, RecordRef)
    Get
      Return _Items
    End Get
  End Property

  Private ReadOnly Property CustomerRecordRefs As Dictionary(Of String, WebServices.RecordRef)
    Get
      Return _CustomerRecordRefs
    End Get
  End Property

  Private ReadOnly Property JobRecordRefs As Dictionary(Of String, WebServices.RecordRef)
    Get
      Return _JobRecordRefs
    End Get
  End Property

  ''' <summary>
  ''' Set once in the constructor; every SuiteTalk call in the class goes through it.
  ''' </summary>
  Protected ReadOnly Property Service As INetSuiteService

  ''' <summary>
  ''' Collects the write responses from UploadRecords, keyed by sheet name.
  ''' </summary>
  Protected ReadOnly Property UploadResults As UploadResults

  Protected Property HasMultipleBudgets As Boolean

  ''' <summary>
  ''' Filled by GetAll during Login. TryGetCustomSegment reads it without making any remote call.
  ''' </summary>
  Private ReadOnly Property CustomSegmentRepository As CustomSegmentRepository

  Protected ReadOnly Property BudgetCategories As Record()
    Get
      Return _budgetCategories.Value
    End Get
  End Property

  Protected ReadOnly Property TaxAccounts As Record()
    Get
      Return _taxAccts.Value
    End Get
  End Property

#End Region

#Region " Constructor"

  ''' <summary>
  ''' Wires up the lazy loaders and the results container, stores the service and the shared ODBC
  ''' string, and picks a custom segment repository. No remote call happens here.
  ''' </summary>
  Public Sub New(ByVal netsuiteService As INetSuiteService, ByVal connectionString As String, Optional ByVal customSegmentRepository As CustomSegmentRepository = Nothing)



    _budgetCategories = New Lazy(Of Record())(AddressOf GetBudgetCategories)
    _taxAccts = New Lazy(Of Record())(AddressOf GetTaxAccounts)

    _UploadResults = New UploadResults
    HasMultipleBudgets = False

    Dim stopWatch As New Stopwatch
    stopWatch.Start()
    ' Initialising is raised before Service is set and Initialised after it. The repository below
    ' is assigned only after Initialised, so an Initialised handler still sees it as Nothing.
    OnInitialising(EventArgs.Empty)
    _Service = netsuiteService

    _odbcConnectionString = connectionString


    OnInitialised(EventArgs.Empty)

    stopWatch.Stop()

    If customSegmentRepository Is Nothing Then
      Me._CustomSegmentRepository = New CustomSegmentRepository(Me.Service)
    Else
      Me._CustomSegmentRepository = customSegmentRepository
    End If

  End Sub


#End Region

#Region " Events "

  Public Event Initialising(ByVal sender As Object, ByVal e As EventArgs)
  Public Event Initialised(ByVal sender As Object, ByVal e As EventArgs)

  Public Event Connecting(ByVal sender As Object, ByVal e As CancelEventArgs)
  Public Event Connected(ByVal sender As Object, ByVal e As EventArgs)

  Public Event Preparing(ByVal sender As Object, ByVal e As PreparingEventArgs)
  Public Event Prepared(ByVal sender As Object, ByVal e As CompletedEventArgs)

  Public Event PreparationProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
  Public Event PreparationProgressComplete(ByVal sender As Object, ByVal e As ProgressCompleteEventArgs)

  Public Event Uploading(ByVal sender As Object, ByVal e As UploadingEventArgs)
  Public Event Uploaded(ByVal sender As Object, ByVal e As UploadedEventArgs)

  Public Event BatchUploading(ByVal sender As Object, ByVal e As UploadBatchUploadingEventArgs)
  Public Event BatchUploaded(ByVal sender As Object, ByVal e As UploadBatchUploadedEventArgs)

  Public Event Cancelled(ByVal sender As Object, ByVal e As EventArgs)

  ''' <summary>
  ''' Each On method raises its event synchronously on the calling thread. For CancelEventArgs
  ''' types, the caller reads Cancel back from the same object once the handlers return.
  ''' </summary>
  Protected Sub OnInitialising(ByVal e As EventArgs)
    RaiseEvent Initialising(Me, e)
  End Sub

  Protected Sub OnInitialised(ByVal e As EventArgs)
    RaiseEvent Initialised(Me, e)
  End Sub

  Protected Sub OnConnecting(ByVal e As CancelEventArgs)
    RaiseEvent Connecting(Me, e)
  End Sub

  Protected Sub OnConnected(ByVal e As EventArgs)
    RaiseEvent Connected(Me, e)
  End Sub

  Protected Sub OnPreparing(ByVal e As PreparingEventArgs)
    RaiseEvent Preparing(Me, e)
  End Sub

  Protected Sub OnPrepared(ByVal e As CompletedEventArgs)
    RaiseEvent Prepared(Me, e)
  End Sub

  Protected Sub OnPreparationProgressComplete(ByVal e As ProgressCompleteEventArgs)
    RaiseEvent PreparationProgressComplete(Me, e)
  End Sub

  Protected Sub OnPreparationProgressChanged(ByVal e As ProgressChangedEventArgs)
    RaiseEvent PreparationProgressChanged(Me, e)
  End Sub

  Protected Sub OnUploading(ByVal e As UploadingEventArgs)
    RaiseEvent Uploading(Me, e)
  End Sub

  Protected Sub OnUploaded(ByVal e As UploadedEventArgs)
    RaiseEvent Uploaded(Me, e)
  End Sub

  Protected Sub OnBatchUploading(ByVal e As UploadBatchUploadingEventArgs)
    RaiseEvent BatchUploading(Me, e)
  End Sub

  Protected Sub OnBatchUploaded(ByVal e As UploadBatchUploadedEventArgs)
    RaiseEvent BatchUploaded(Me, e)
  End Sub

  Protected Sub OnCancelled(ByVal e As EventArgs)
    RaiseEvent Cancelled(Me, e)
  End Sub

#End Region

#Region " Protected Methods "

  ''' <summary>
  ''' Returns True only when neither the Connecting handler nor the Connected handler set Cancel.
  ''' Exceptions from the repository load, the login or the period load reach the caller unchanged.
  ''' </summary>
  Protected Overridable Function Login() As Boolean

    Dim stopWatch As New Stopwatch
    stopWatch.Start()


    ' The same args object goes to Connecting and Connected. Cancel in Connecting skips every
    ' remote call. Cancel in Connected still returns False, but only after login and the period
    ' load have happened. The session is taken first either way, as the uploads always log out.
    Dim connectEventArgs As New CancelEventArgs
    OnConnecting(connectEventArgs)

    ' The custom fields are loaded before the session is taken: loading signs in on its own, and
    ' the service allows one session at a time.
    If Not connectEventArgs.Cancel Then CustomSegmentRepository.GetAll()
    Service.Login()
    If connectEventArgs.Cancel Then Return False

    ' PeriodManager uses the session that was just opened, and GetPeriod filters the list it
    ' returns.
    _periodManager = New PeriodManager(Service)
    _periodList = _periodManager.GetPeriods()
    OnConnected(connectEventArgs)

    If connectEventArgs.Cancel Then Return False

    stopWatch.Stop()

    Return True

  End Function

  ''' <summary>
  ''' Resets the resolver caches so later lookups query NetSuite again. Sales tax items, employees,
  ''' the lazily loaded budget categories and tax accounts, and the period list from Login are all
  ''' kept.
  ''' </summary>
  Protected Overridable Sub ClearCaches()

    Accounts.Clear()
    AccountsById.Clear()
    Budgets.Clear()
    Periods.Clear()
    Subsidiaries.Clear()

    Accounts.Clear()
    AccountsById.Clear()
    Departments.Clear()
    Classes.Clear()
    Locations.Clear()
    Items.Clear()
    CustomerRecordRefs.Clear()
    JobRecordRefs.Clear()

  End Sub

  ''' <summary>
  ''' True exactly when GetPeriod returns a period; exceptions from GetPeriod still propagate.
  ''' </summary>
  Protected Function TryGetPeriod(ByVal periodName As String, ByVal subsidiaryName As String, ByRef value As Period) As Boolean

    value = GetPeriod(periodName, subsidiaryName)

    If value IsNot Nothing Then Return True

    Return False

  End Function

  ''' <summary>
  ''' Resolves from the in-memory list loaded by Login, not by a search. For example, period P01
  ''' with subsidiary S1 uses the key P01S1. With an empty subsidiary the key is just P01 and no
  ''' calendar filter applies.
  ''' </summary>
  Protected Function GetPeriod(ByVal periodName As String, ByVal subsidiaryName As String) As Period

    Dim value As Period = Nothing
    Dim key = periodName & subsidiaryName

    If Not Periods.TryGetValue(key, value) Then
      ' The query is deferred. The optional calendar filter below is composed onto it before
      ' FirstOrDefault runs it.
      Dim foundPeriods As IEnumerable(Of Period) = From p In Me._periodList Where p.PeriodName = periodName

      Dim fiscalCalendarName As String = String.Empty
      ' If the subsidiary can't be resolved or has no fiscal calendar, the first period with that
      ' name in any calendar is taken.
      If TryGetFiscalCalendarName(subsidiaryName, fiscalCalendarName) Then
        foundPeriods = foundPeriods.Where(Function(p) p.FiscalCalendarName = fiscalCalendarName)
      End If

      value = foundPeriods.FirstOrDefault
      ' BudgetIndex must lie between 1 and BudgetUploadPeriodCount. With a count of 12, an index
      ' of 0 or 13 throws. The throw happens before caching, so the same call repeats the filter
      ' and throws again next time.
      If value IsNot Nothing AndAlso (value.BudgetIndex < 1 Or value.BudgetIndex > AppSettingsHelpers.BudgetUploadPeriodCount) Then
        Throw New IndexOutOfRangeException(String.Format(My.Resources.Messages.Netsuite_Only_Allows_Periods, AppSettingsHelpers.BudgetUploadPeriodCount))
      End If

      ' A miss is stored as Nothing, so later calls with the same key return Nothing from the
      ' cache without filtering the list again.
      Periods.Add(key, value)
    End If

    Return value

  End Function

  ''' <summary>
  ''' Writes a calendar name to value only when the subsidiary name is not blank, resolves by name
  ''' and has a fiscal calendar. Resolving it may run a subsidiary search and cache the result.
  ''' </summary>
  Private Function TryGetFiscalCalendarName(ByVal subsidiaryName As String, ByRef value As String) As String

    'Need to get the fiscal calendar for the currently selected subsidiary
    Dim selectedSubsidiary As Subsidiary = Nothing
    If Not String.IsNullOrWhiteSpace(subsidiaryName) AndAlso TryGetSubsidiary(subsidiaryName, selectedSubsidiary) AndAlso selectedSubsidiary.fiscalCalendar IsNot Nothing Then
      value = selectedSubsidiary.fiscalCalendar.name
      Return True
    End If
    Return False

  End Function

  Protected Function TryGetSubsidiary(ByVal subsidiaryName As String, ByRef value As Subsidiary) As Boolean
    Return TryGetSubsidiary(subsidiaryName, NetSuiteReferenceType.Name, value)
  End Function

  ''' <summary>
  ''' Checks the cache first. The cache key is the raw string whatever the lookup type, so the same
  ''' text looked up as a name and as an id shares one entry. On a miss it searches active
  ''' subsidiaries only and caches the first match. Failed or empty searches are not cached, so they
  ''' repeat on every call.
  ''' </summary>
  Protected Function TryGetSubsidiary(ByVal subsidiaryName As String, ByVal type As NetSuiteReferenceType, ByRef value As Subsidiary) As Boolean

    If Subsidiaries.TryGetValue(subsidiaryName, value) Then
      Return True
    End If

    Dim search As New SubsidiarySearch
    Dim basicSearch As New SubsidiarySearchBasic

    Select Case type
      Case NetSuiteReferenceType.InternalId
        basicSearch.internalIdNumber = SuiteTalkFactory.NewSearchLongField(subsidiaryName, SearchLongFieldOperator.equalTo)
      Case NetSuiteReferenceType.ExternalId
        basicSearch.externalIdString = SuiteTalkFactory.NewSearchStringField(subsidiaryName, SearchStringFieldOperator.[is])
      Case Else
        basicSearch.name = SuiteTalkFactory.NewSearchStringField(subsidiaryName, SearchStringFieldOperator.[is])
    End Select

    basicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
    search.basic = basicSearch
    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      value = response.recordList.FirstOrDefault
      If value IsNot Nothing Then
        Subsidiaries.Add(subsidiaryName, value)
        Return True
      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' Accounts without a number are indexed by id only. Dictionary.Add throws on a duplicate key, so
  ''' this expects none of these numbers or ids to be cached yet, for example right after
  ''' ClearCaches.
  ''' </summary>
  Private Sub AddAccountsToCache(ByVal accounts As IEnumerable(Of Account))
    For Each account As Account In accounts
      If account.acctNumber IsNot Nothing Then Me.Accounts.Add(account.acctNumber, account)
      Me.AccountsById.Add(account.internalId, account)
    Next

  End Sub

  ''' <summary>
  ''' Loads all active accounts in one SearchAll call so that later number lookups hit the cache. On
  ''' failure only a trace line is written and the caches stay as they were, leaving
  ''' TryGetAccountByNumber to search for each account.
  ''' </summary>
  Protected Sub PreloadAccounts()

    Dim search As New AccountSearch
    Dim basicSearch As New AccountSearchBasic

    basicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
    search.basic = basicSearch

    Dim response = Service.SearchAll(search)

    If response.status.isSuccess Then
      AddAccountsToCache(response.recordList.Cast(Of Account))
    Else
      Trace.WriteLine($"Preload accounts search failed: {response.status.statusDetail.First.message}, Page Index: {response.pageIndex}, Total Records:{response.totalRecords}, SearchId: {response.searchId}")
    End If
  End Sub

  Protected Function TryGetAccountByNumber(ByVal accountNumber As String, ByRef value As Account) As Boolean
    Return TryGetAccountByNumber(accountNumber, NetSuiteReferenceType.Name, value)
  End Function

  ''' <summary>
  ''' Unlike the other resolvers, a hit here needs exactly one matching active account; zero or
  ''' several matches return False. Hits go into the Accounts cache it shares with
  ''' TryGetAccountByName, under the string passed in.
  ''' </summary>
  Protected Function TryGetAccountByNumber(ByVal accountNumber As String, ByVal type As NetSuiteReferenceType, ByRef value As Account) As Boolean

    If Accounts.TryGetValue(accountNumber, value) Then
      Return True
    End If

    ' TryGetValue leaves value as Nothing on a miss, so this search branch is what runs after a
    ' cache miss.
    If value Is Nothing Then

      Dim search As New AccountSearch
      Dim basicSearch As New AccountSearchBasic

      Select Case type
        Case NetSuiteReferenceType.InternalId
          basicSearch.internalIdNumber = SuiteTalkFactory.NewSearchLongField(accountNumber, SearchLongFieldOperator.equalTo)
        Case NetSuiteReferenceType.ExternalId
          basicSearch.externalIdString = SuiteTalkFactory.NewSearchStringField(accountNumber, SearchStringFieldOperator.[is])
        Case Else
          basicSearch.number = SuiteTalkFactory.NewSearchStringField(accountNumber, SearchStringFieldOperator.[is])
      End Select

      basicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
      search.basic = basicSearch
      Dim response = Service.Search(search)

      If response.status.isSuccess AndAlso response.recordList.Length = 1 Then
        value = response.recordList(0)
        Accounts.Add(accountNumber, value)
        Return True
      End If

      Return False

    End If

    Return True

  End Function

  ''' <summary>
  ''' Searches by account name but caches in the same Accounts dictionary as the number lookup. A
  ''' name equal to a cached account number therefore returns that entry. When several accounts
  ''' match, the first is taken.
  ''' </summary>
  Protected Function TryGetAccountByName(ByVal accountName As String, ByRef value As Account) As Boolean

    If Accounts.TryGetValue(accountName, value) Then
      Return True
    End If

    If value Is Nothing Then

      Dim search As New AccountSearch
      Dim basicSearch As New AccountSearchBasic

      basicSearch.name = SuiteTalkFactory.NewSearchStringField(accountName, SearchStringFieldOperator.[is])
      basicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
      search.basic = basicSearch
      Dim response = Service.Search(search)

      If response.status.isSuccess Then
        value = response.recordList.FirstOrDefault
        If value IsNot Nothing Then
          Accounts.Add(accountName, value)
          Return True
        End If
      End If

      Return False

    End If

    Return True

  End Function

  Protected Function TryGetDepartment(ByVal departmentName As String, ByRef value As Department) As Boolean
    Return TryGetDepartment(departmentName, NetSuiteReferenceType.Name, value)
  End Function

  ''' <summary>
  ''' Works like TryGetSubsidiary: active departments only, the first match is cached and misses are
  ''' not cached.
  ''' </summary>
  Protected Function TryGetDepartment(ByVal departmentName As String, ByVal type As NetSuiteReferenceType, ByRef value As Department) As Boolean

    If Departments.TryGetValue(departmentName, value) Then
      Return True
    End If

    Dim search As New DepartmentSearch
    Dim basicSearch As New DepartmentSearchBasic

    Select Case type
      Case NetSuiteReferenceType.InternalId
        basicSearch.internalIdNumber = SuiteTalkFactory.NewSearchLongField(departmentName, SearchLongFieldOperator.equalTo)
      Case NetSuiteReferenceType.ExternalId
        basicSearch.externalIdString = SuiteTalkFactory.NewSearchStringField(departmentName, SearchStringFieldOperator.[is])
      Case Else
        basicSearch.name = SuiteTalkFactory.NewSearchStringField(departmentName, SearchStringFieldOperator.[is])
    End Select

    basicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
    search.basic = basicSearch
    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      value = response.recordList.FirstOrDefault
      If value IsNot Nothing Then
        Departments.Add(departmentName, value)
        Return True
      End If
    End If

    Return False

  End Function

  Protected Function TryGetClassification(ByVal classificationName As String, ByRef value As Classification) As Boolean
    Return TryGetClassification(classificationName, NetSuiteReferenceType.Name, value)
  End Function

  ''' <summary>
  ''' Same pattern for classes: active only, the first match is cached and misses repeat the search.
  ''' </summary>
  Protected Function TryGetClassification(ByVal classificationName As String, ByVal type As NetSuiteReferenceType, ByRef value As Classification) As Boolean

    If Classes.TryGetValue(classificationName, value) Then
      Return True
    End If

    Dim search As New ClassificationSearch
    Dim basicSearch As New ClassificationSearchBasic

    Select Case type
      Case NetSuiteReferenceType.InternalId
        basicSearch.internalIdNumber = SuiteTalkFactory.NewSearchLongField(classificationName, SearchLongFieldOperator.equalTo)
      Case NetSuiteReferenceType.ExternalId
        basicSearch.externalIdString = SuiteTalkFactory.NewSearchStringField(classificationName, SearchStringFieldOperator.[is])
      Case Else
        basicSearch.name = SuiteTalkFactory.NewSearchStringField(classificationName, SearchStringFieldOperator.[is])
    End Select

    basicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
    search.basic = basicSearch
    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      value = response.recordList.FirstOrDefault
      If value IsNot Nothing Then
        Classes.Add(classificationName, value)
        Return True
      End If
    End If

    Return False

  End Function

  Protected Function TryGetLocation(ByVal locationName As String, ByRef value As Location) As Boolean
    Return TryGetLocation(locationName, NetSuiteReferenceType.Name, value)
  End Function

  ''' <summary>
  ''' Same pattern for locations: active only, the first match is cached and misses repeat the
  ''' search.
  ''' </summary>
  Protected Function TryGetLocation(ByVal locationName As String, ByVal type As NetSuiteReferenceType, ByRef value As Location) As Boolean

    If Locations.TryGetValue(locationName, value) Then
      Return True
    End If

    Dim search As New LocationSearch
    Dim BasicSearch As New LocationSearchBasic

    Select Case type
      Case NetSuiteReferenceType.InternalId
        BasicSearch.internalIdNumber = SuiteTalkFactory.NewSearchLongField(locationName, SearchLongFieldOperator.equalTo)
      Case NetSuiteReferenceType.ExternalId
        BasicSearch.externalIdString = SuiteTalkFactory.NewSearchStringField(locationName, SearchStringFieldOperator.[is])
      Case Else
        BasicSearch.name = SuiteTalkFactory.NewSearchStringField(locationName, SearchStringFieldOperator.[is])
    End Select

    BasicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
    search.basic = BasicSearch

    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      value = response.recordList.FirstOrDefault
      If value IsNot Nothing Then
        Locations.Add(locationName, value)
        Return True
      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' Matches on item id among active items and caches only the RecordRef built by ToRecordRef. A
  ''' record that yields no reference returns False.
  ''' </summary>
  Protected Function TryGetItem(ByVal itemName As String, ByRef value As RecordRef) As Boolean

    If Items.TryGetValue(itemName, value) Then
      Return True
    End If

    Dim search As New ItemSearch
    Dim basicSearch As New ItemSearchBasic

    basicSearch.itemId = SuiteTalkFactory.NewSearchStringField(itemName, SearchStringFieldOperator.[is])
    basicSearch.isInactive = SuiteTalkFactory.NewSearchBooleanField(False)
    search.basic = basicSearch
    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      Dim searchResponse As Record = response.recordList.FirstOrDefault
      If searchResponse IsNot Nothing Then
        value = searchResponse.ToRecordRef()
        If value IsNot Nothing Then
          Items.Add(itemName, value)
          Return True
        End If
      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' Searches by item id with no inactive filter, so an inactive tax item can match. The first
  ''' result is cached.
  ''' </summary>
  Protected Function TryGetSalesTaxItem(ByVal taxCodeName As String, ByRef value As SalesTaxItem) As Boolean

    If _salesTaxItems.TryGetValue(taxCodeName, value) Then
      Return True
    End If

    Dim search As New SalesTaxItemSearch
    Dim basicSearch As New SalesTaxItemSearchBasic

    basicSearch.itemId = SuiteTalkFactory.NewSearchStringField(taxCodeName, SearchStringFieldOperator.[is])

    search.basic = basicSearch
    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      value = response.recordList.FirstOrDefault
      If value IsNot Nothing Then
        _salesTaxItems.Add(taxCodeName, value)
        Return True
      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' Scans the lazily loaded tax accounts, so the first call triggers the GetAll. The lambda's
  ''' parameter is typed TaxAcct, so each record is cast to that type as it is tested. Matches the
  ''' name exactly and keeps no cache beyond the list itself.
  ''' </summary>
  Protected Function TryGetTaxAccount(ByVal taxAccountName As String, ByRef value As Record) As Boolean

    value = Me.TaxAccounts.FirstOrDefault(Function(ta As TaxAcct) ta.name = taxAccountName)

    If value IsNot Nothing Then Return True

    Return False

  End Function

  ''' <summary>
  ''' Has no inactive filter. For the name-style type it matches on entity id. This is the only
  ''' overload, so callers always pass a lookup type.
  ''' </summary>
  Protected Function TryGetEmployee(ByVal employeeName As String, ByVal type As NetSuiteReferenceType, ByRef value As Employee) As Boolean

    If _employees.TryGetValue(employeeName, value) Then
      Return True
    End If

    Dim search As New EmployeeSearch
    Dim basicSearch As New EmployeeSearchBasic

    Select Case type
      Case NetSuiteReferenceType.InternalId
        basicSearch.internalIdNumber = SuiteTalkFactory.NewSearchLongField(employeeName, SearchLongFieldOperator.equalTo)
      Case NetSuiteReferenceType.ExternalId
        basicSearch.externalIdString = SuiteTalkFactory.NewSearchStringField(employeeName, SearchStringFieldOperator.[is])
      Case Else
        basicSearch.entityId = SuiteTalkFactory.NewSearchStringField(employeeName, SearchStringFieldOperator.[is])
    End Select

    search.basic = basicSearch
    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      value = response.recordList.FirstOrDefault
      If value IsNot Nothing Then
        _employees.Add(employeeName, value)
        Return True
      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' Reads the lazily loaded category list, so the first call runs GetAll. Takes the first active
  ''' category whose name matches exactly; each record is cast to BudgetCategory by the lambda.
  ''' </summary>
  Protected Function TryGetBudgetCategory(ByVal categoryName As String, ByRef value As BudgetCategory) As Boolean

    value = Me.BudgetCategories.FirstOrDefault(Function(bc As BudgetCategory) bc.name = categoryName AndAlso Not bc.isInactive)

    If value IsNot Nothing Then Return True

    Return False

  End Function

  ''' <summary>
  ''' Loader for the Lazy field, making one GetAll call per instance. On failure the status details
  ''' and message go to ThrowNetSuiteException; if that returns, Nothing becomes the stored list.
  ''' </summary>
  Protected Function GetBudgetCategories() As Record()

    Dim tempBudgetCategories As Record() = Nothing

    Dim request As New GetAllRecord With {
      .recordType = GetAllRecordType.budgetCategory,
      .recordTypeSpecified = True
    }

    Dim response As GetAllResult = Service.GetAll(request)

    If response.status.isSuccess Then
      tempBudgetCategories = response.recordList
    Else
      Dim Message As String = My.Resources.Messages.Unable_To_Retrieve_Budget_Categories
      SuiteTalkFactory.ThrowNetSuiteException(response.status.statusDetail, Message)
    End If

    Return tempBudgetCategories

  End Function

  ''' <summary>
  ''' Same GetAll pattern, for the tax accounts behind TaxAccounts.
  ''' </summary>
  Private Function GetTaxAccounts() As Record()

    Dim tempTaxAccounts As Record() = Nothing

    Dim request As New GetAllRecord With {
      .recordType = GetAllRecordType.taxAcct,
      .recordTypeSpecified = True
    }

    Dim response As GetAllResult = Service.GetAll(request)

    If response.status.isSuccess Then
      tempTaxAccounts = response.recordList
    Else
      Dim Message As String = "Unable to retrieve tax codes"
      SuiteTalkFactory.ThrowNetSuiteException(response.status.statusDetail, Message)
    End If

    Return tempTaxAccounts

  End Function

  ''' <summary>
  ''' Looks up by the definition's name and field type. No remote call is made, because the
  ''' repository was filled during Login.
  ''' </summary>
  Protected Function TryGetCustomSegment(ByVal customSegmentDefinition As CustomSegmentDefinition, ByRef customSegment As CustomFieldInfo) As Boolean
    customSegment = Me.CustomSegmentRepository.Get_ByName(customSegmentDefinition.Name, customSegmentDefinition.CustomFieldType)
    If customSegment Is Nothing Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Makes no remote call; only values already in the segment's Values dictionary are found.
  ''' </summary>
  Protected Function TryGetCustomRecord(ByVal customSegment As CustomFieldInfo, ByVal value As String, ByRef customRecord As WebServices.CustomRecord) As Boolean

    If customSegment.Values.TryGetValue(value, customRecord) Then
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Not cached. Each call searches journal transactions by tran id, then does a second Get by
  ''' internal id and returns the record from that Get.
  ''' </summary>
  Protected Function TryGetJournal(ByVal entryNo As String, ByRef value As JournalEntry) As Boolean

    Dim search As New TransactionSearch
    Dim searchBasic As New TransactionSearchBasic

    searchBasic.type = SuiteTalkFactory.NewSearchEnumMultiSelectField(New String() {"_journal"}, SearchEnumMultiSelectFieldOperator.anyOf)

    searchBasic.tranId = SuiteTalkFactory.NewSearchStringField(entryNo, SearchStringFieldOperator.[is])

    search.basic = searchBasic
    Dim response = Service.Search(search)

    If response.status.isSuccess Then
      value = response.recordList.FirstOrDefault
      If value IsNot Nothing Then
        value = Service.Get(New RecordRef With {.internalId = value.internalId, .type = RecordType.journalEntry, .typeSpecified = True}).record
        Return True
      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' Queries over ODBC rather than SuiteTalk. The table and column names depend on whether the
  ''' connection string contains NETSUITE2.COM, compared case-insensitively through ToUpper. The ?
  ''' marker binds to jobName, and the first column of the first row becomes the job's internal id.
  ''' Misses are not cached.
  ''' </summary>
  Protected Function TryGetJob(ByVal jobName As String, ByRef value As WebServices.RecordRef) As Boolean

    ThrowIfConnectionStringIsNull()

    If JobRecordRefs.TryGetValue(jobName, value) Then
      Return True
    End If

    If value Is Nothing Then

      Dim sql = "SELECT CUSTOMER_ID FROM CUSTOMERS WHERE CUSTOMERS.CATEGORY_0 = 'JOB' AND FULL_NAME = ? AND ISINACTIVE = 'No' "

      If _odbcConnectionString.ToUpper.Contains("NETSUITE2.COM") Then
        sql = "SELECT JOB.ID FROM JOB WHERE JOB.ALTNAME = ? AND JOB.ISINACTIVE = 'F' "
      End If

      ' Disposing the reader also closes its connection, because GetDataReader opens it with
      ' CloseConnection.
      Using dataReader = Me.GetDataReader(_odbcConnectionString, sql, CommandType.Text, {jobName})
        If dataReader IsNot Nothing AndAlso dataReader.Read Then
          value = New WebServices.RecordRef With {.internalId = CStr(dataReader.GetValue(0)), .type = RecordType.job, .typeSpecified = True}
          Me.JobRecordRefs.Add(jobName, value)
          Return True
        Else
          Return False
        End If
      End Using

    End If

    Return False

  End Function

  ''' <summary>
  ''' Works like TryGetJob but for customers. The customer and job caches are separate, so one name
  ''' can be cached in both.
  ''' </summary>
  Protected Function TryGetCustomer(ByVal customerName As String, ByRef value As WebServices.RecordRef) As Boolean
    ThrowIfConnectionStringIsNull()

    If CustomerRecordRefs.TryGetValue(customerName, value) Then
      Return True
    End If

    If value Is Nothing Then
      Dim sql = "SELECT CUSTOMER_ID FROM CUSTOMERS WHERE CUSTOMERS.CATEGORY_0 = 'CUSTOMER' AND FULL_NAME = ? AND ISINACTIVE = 'No' "
      If _odbcConnectionString.ToUpper.Contains("NETSUITE2.COM") Then
        sql = "SELECT CUSTOMER.ID FROM CUSTOMER WHERE CUSTOMER.ALTNAME = ? AND CUSTOMER.ISINACTIVE = 'F' "
      End If

      Using dataReader = GetDataReader(_odbcConnectionString, sql, CommandType.Text, {customerName})
        If dataReader IsNot Nothing AndAlso dataReader.Read Then
          value = New WebServices.RecordRef With {.internalId = CStr(dataReader.GetValue(0)), .type = RecordType.customer, .typeSpecified = True}
          CustomerRecordRefs.Add(customerName, value)
          Return True
        Else
          Return False
        End If
      End Using


    End If

    Return False

  End Function

  ''' <summary>
  ''' The connection is not in a Using block because the returned reader owns it: CloseConnection
  ''' closes it when the caller disposes the reader. If Open or ExecuteReader fails, the connection
  ''' is disposed here and the exception is rethrown.
  ''' </summary>
  Private Function GetDataReader(ByVal connectionString As String, ByVal sql As String, ByVal commandType As CommandType, ByVal parameters As Object()) As System.Data.Odbc.OdbcDataReader
    Dim connection As New Odbc.OdbcConnection(connectionString)

    Using command As Odbc.OdbcCommand = connection.CreateCommand()

      command.CommandText = sql
      command.CommandType = commandType

      ' ODBC binds ? markers by position, so the parameters must be in marker order; the names
      ' param1, param2 and so on follow that same order.
      For i As Integer = 0 To parameters.Count - 1
        Dim paramValue = parameters(i)
        command.AddParameter("param" & i + 1, paramValue)
      Next

      Try
        connection.Open()

        Return command.ExecuteReader(CommandBehavior.CloseConnection)
      Catch
        connection.Dispose()
        Throw
      End Try

    End Using

  End Function

  ''' <summary>
  ''' Blank and whitespace-only strings also throw. The check runs before any cache read, so even
  ''' cached customers and jobs need the string to be set.
  ''' </summary>
  Private Sub ThrowIfConnectionStringIsNull()
    If String.IsNullOrWhiteSpace(_odbcConnectionString) Then
      Throw New InvalidOperationException("NetSuite ODBC Connection String has not been set.")
    End If
  End Sub

#End Region

#Region " Upload "

  Protected Enum UploadType
    Add
    Update
  End Enum

  ''' <summary>
  ''' Pairs a sheet name with its records. A blank or whitespace name throws ArgumentNullException,
  ''' as a missing list does.
  ''' </summary>
  Protected Class UploadBatch(Of T)

    Public ReadOnly Property Records As IEnumerable(Of T)
    Public ReadOnly Property SheetName As String

    Public Sub New(ByVal sheetName As String, ByVal records As IEnumerable(Of T))
      If String.IsNullOrWhiteSpace(sheetName) Then Throw New ArgumentNullException("sheetName")
      If records Is Nothing Then Throw New ArgumentNullException("records")

      Me._SheetName = sheetName
      Me._Records = records
    End Sub

  End Class

  ''' <summary>
  ''' Sends records in batches of 20 through AddList or UpdateList. Returns True if a BatchUploading
  ''' handler cancelled and False once every batch was sent. For example, 45 records give batches of
  ''' 20, 20 and 5, with running counts 20, 40 and 45 and indexes 1, 2 and 3. The fourth pass finds
  ''' an empty batch and exits. The batch count, sheet count and sheet index are always passed as 0.
  ''' </summary>
  Protected Overridable Function UploadRecords(records As IEnumerable(Of Record), uploadType As UploadType, sheetName As String) As Boolean

    Dim batchIndex As Integer = 0
    Dim counter As Integer = 0
    Dim cancel As Boolean = False
    Do While cancel = False
      batchIndex = batchIndex + 1
      ' Skip, Take and Count enumerate records again on every pass. The sequence must give the
      ' same items each time, and a materialized list avoids re-running a query.
      Dim batchList = records.Skip(20 * counter).Take(20).ToArray()
      If batchList.Count = 0 Then Exit Do 'Exit the do loop when all batches have been consumed

      Dim batchUploadingEventArgs As New UploadBatchUploadingEventArgs(20 * counter + batchList.Count, records.Count, batchIndex, 0, batchList, sheetName, 0, 0)
      OnBatchUploading(batchUploadingEventArgs)
      ' Cancelling stops before this batch is sent. Earlier batches are already written and
      ' recorded in UploadResults.
      If batchUploadingEventArgs.Cancel Then cancel = True : Exit Do

      Dim response As WriteResponseList
      Select Case uploadType
        Case UploadType.Add
          response = Service.AddList(batchList)
        Case UploadType.Update
          response = Service.UpdateList(batchList)
        Case Else
          Throw New NotImplementedException("Upload Type Not Supported")
      End Select

      ' The response status is not checked here; each batch's write responses are stored as
      ' returned, under the sheet name.
      Me.UploadResults.Add(sheetName, response.writeResponse)

      OnBatchUploaded(New UploadBatchUploadedEventArgs(20 * counter + batchList.Count, records.Count, batchIndex, 0, batchList, response.writeResponse, sheetName, 0, 0))
      counter = counter + 1
    Loop

    Return cancel
  End Function

#End Region

End Class

#Region " Event Args "

''' <summary>
''' Unknown is the first member, so a default UploadedStatus reads as Unknown.
''' </summary>
Public Enum UploadedStatus
  Unknown
  Idle
  Uploaded
  [Error]
  Deleted
End Enum

''' <summary>
''' Idle is the first member, so a default PreparedStatus reads as Idle.
''' </summary>
Public Enum PreparedStatus
  Idle
  Prepared
  [Error]
End Enum

' Custom classes for raising events.
Public Class ExceptionEventArgs
  Inherits EventArgs

  Public Sub New()
  End Sub

  Public Sub New(ByVal exception As Exception)
    Me.Exception = exception
  End Sub

  Public Property Exception As Exception

End Class

Public Class LoadingEventArgs
  Inherits EventArgs

  Public Sub New(ByVal sheetName As String)
    Me.SheetName = sheetName
  End Sub

  Public Property SheetName As String

End Class

Public Class LoadedEventArgs
  Inherits EventArgs

  Public Sub New(ByVal sheetName As String, ByVal records As System.Data.DataTable)
    Me.SheetName = sheetName
    Me.Records = records
  End Sub

  Public Property SheetName As String
  Public Property Records As System.Data.DataTable

End Class

Public Class BudgetEventArgs
  Inherits EventArgs

  Public Sub New(ByVal nsBudget As WebServices.Budget)
    Me.Budget = nsBudget
  End Sub

  Public Property Budget As WebServices.Budget

End Class

' Old event args of the BudgetLine/CustomerData/JobData model, which this version no longer has; nothing raises them.
#If False Then
Public Class CustomerEventArgs
  Inherits EventArgs

  Public Sub New(ByVal customerData As CustomerData)
    Me.CustomerData = customerData
  End Sub

  Public Property CustomerData As CustomerData

End Class

Public Class JobEventArgs
  Inherits EventArgs

  Public Sub New(ByVal jobData As JobData)
    Me.JobData = jobData
  End Sub

  Public Property JobData As JobData

End Class

Public Class BudgetLineInfoEventArgs
  Inherits EventArgs

  Public Sub New(ByVal nsAccount As WebServices.Account, ByVal nsPeriod As Period, ByVal budgetLine As BudgetLine)
    Me.Account = nsAccount
    Me.Period = nsPeriod
    Me.BudgetLine = budgetLine
  End Sub

  Public Property Account As WebServices.Account
  Public Property Period As Period
  Public Property BudgetLine As BudgetLine

End Class

#End If

''' <summary>
''' Inherits CancelEventArgs, so a handler can set Cancel on the same object for the raiser to read
''' afterwards.
''' </summary>
Public Class PreparationProgressEventArgs
  Inherits CancelEventArgs

  Public Sub New(ByVal sheetName As String, ByVal sheetCount As Integer, ByVal sheetIndex As Integer)
    Me.SheetName = sheetName
    Me.SheetCount = sheetCount
    Me.SheetIndex = sheetIndex
  End Sub

  Public Property SheetName As String
  Public Property SheetCount As Integer
  Public Property SheetIndex As Integer

End Class

Public Class UploadProgressEventArgs
  Inherits CancelEventArgs

  Public Sub New(ByVal sheetName As String, ByVal recordCount As Integer, ByVal recordIndex As Integer)
    Me.SheetName = sheetName
    Me.RecordCount = recordCount
    Me.RecordIndex = recordIndex
  End Sub

  Public Property SheetName As String
  Public Property RecordCount As Integer
  Public Property RecordIndex As Integer

End Class

' Event arguments for raising the PreparationProgress event.
Public Class PreparationProgressChangedEventArgs
  Inherits System.ComponentModel.ProgressChangedEventArgs

  ''' <summary>
  ''' The percentage and user state go to ProgressChangedEventArgs, which exposes them as
  ''' ProgressPercentage and UserState.
  ''' </summary>
  Public Sub New(ByVal sheetName As String, ByVal sheetCount As Integer, ByVal sheetIndex As Integer, ByVal progressPercentage As Integer, ByVal userState As Object)
    MyBase.New(progressPercentage, userState)
    Me.SheetName = sheetName
    Me.SheetCount = sheetCount
    Me.SheetIndex = sheetIndex
  End Sub

  Public Property SheetName As String
  Public Property SheetCount As Integer
  Public Property SheetIndex As Integer
End Class

' Event arguments for raising the PreparationComplete event.
Public Class PreparationProgressCompleteEventArgs
  Inherits System.ComponentModel.RunWorkerCompletedEventArgs

  ''' <summary>
  ''' Reading Result on the RunWorkerCompletedEventArgs base rethrows when an exception was given
  ''' and throws when cancelled is True. Handlers should check Error and Cancelled before reading
  ''' it.
  ''' </summary>
  Public Sub New(ByVal preparedStatus As PreparedStatus, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal result As Object)
    MyBase.New(result, exception, cancelled)
    Me.PreparedStatus = preparedStatus
  End Sub

  Public Property PreparedStatus As PreparedStatus

End Class

' Event arguments for raising the UploadProgress event.
Public Class UploadProgressChangedEventArgs
  Inherits System.ComponentModel.ProgressChangedEventArgs
  Public Sub New(ByVal sheetName As String, ByVal sheetCount As Integer, ByVal sheetIndex As Integer, ByVal progressPercentage As Integer, ByVal userState As Object)
    MyBase.New(progressPercentage, userState)
    Me.SheetName = sheetName
    Me.SheetCount = sheetCount
    Me.SheetIndex = sheetIndex
  End Sub

  Public Property SheetName As String
  Public Property SheetCount As Integer
  Public Property SheetIndex As Integer

End Class

' Event arguments for raising the UploadComplete event.
Public Class UploadProgressCompleteEventArgs
  Inherits System.ComponentModel.RunWorkerCompletedEventArgs

  ''' <summary>
  ''' Has the same base behaviour: Result can be read only when exception is Nothing and cancelled
  ''' is False.
  ''' </summary>
  Public Sub New(ByVal uploadStatus As UploadedStatus, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal result As Object)
    MyBase.New(result, exception, cancelled)
    Me.UploadedStatus = uploadStatus
  End Sub

  Public Property UploadedStatus As UploadedStatus

End Class

' Older copies of UploadBatchUploadingEventArgs/UploadBatchUploadedEventArgs; the current ones are in PreparingEventArgs.vb.
#If False Then
' Event arguments for raising the UploadProgress event.
Public Class UploadBatchUploadingEventArgs
  Inherits System.ComponentModel.CancelEventArgs

  Public Sub New(ByVal recordCount As Integer, ByVal totalRecordCount As Integer, ByVal batchIndex As Integer, ByVal batchCount As Integer, ByVal batch As Object, ByVal sheetName As String, ByVal sheetCount As Integer, ByVal sheetIndex As Integer)
    Me.RecordCount = recordCount
    Me.TotalRecordCount = totalRecordCount
    Me.BatchIndex = batchIndex
    Me.BatchCount = batchCount
    Me.Batch = batch
    Me.SheetName = sheetName
    Me.SheetCount = sheetCount
    Me.SheetIndex = sheetIndex
  End Sub

  Public Property RecordCount As Integer
  Public Property TotalRecordCount As Integer
  Public Property BatchIndex As Integer
  Public Property BatchCount As Integer
  Public Property Batch As Object
  Public Property SheetName As String
  Public Property SheetCount As Integer
  Public Property SheetIndex As Integer

End Class

' Event arguments for raising the UploadComplete event.
Public Class UploadBatchUploadedEventArgs
  Inherits EventArgs

  Public Sub New(ByVal recordCount As Integer, ByVal totalRecordCount As Integer, ByVal batchIndex As Integer, ByVal batchCount As Integer, ByVal batch As Object, ByVal writeResponse As Object, ByVal sheetName As String, ByVal sheetCount As Integer, ByVal sheetIndex As Integer)
    Me.RecordCount = recordCount
    Me.TotalRecordCount = totalRecordCount
    Me.BatchIndex = batchIndex
    Me.BatchCount = batchCount
    Me.Batch = batch
    Me.WriteResponse = writeResponse
    Me.SheetName = sheetName
    Me.SheetCount = sheetCount
    Me.SheetIndex = sheetIndex
  End Sub

  Public Property RecordCount As Integer
  Public Property TotalRecordCount As Integer
  Public Property BatchIndex As Integer
  Public Property BatchCount As Integer
  Public Property Batch As Object
  Public Property WriteResponse As Object
  Public Property SheetName As String
  Public Property SheetCount As Integer
  Public Property SheetIndex As Integer

End Class

#End If

''' <summary>
''' Chooses the search field the resolvers filter on. Any value other than InternalId or ExternalId,
''' Name included, falls to the Case Else field: entity id for employees, number for accounts and
''' name elsewhere.
''' </summary>
Public Enum NetSuiteReferenceType
  Name
  InternalId
  ExternalId
  ''' <summary>Not stated (a mapping that names the record): looked up by name.</summary>
  None
End Enum

#End Region

#If False Then
' Class to encapsulate the BudgetMonthlyLine table
' Inherits from BudgetLine i.e. identifies and sets dimensions for the line.
Public Class BudgetMonthlyLine
  Inherits BudgetLine

  Public Property BudgetAmount As Decimal

End Class
#End If
