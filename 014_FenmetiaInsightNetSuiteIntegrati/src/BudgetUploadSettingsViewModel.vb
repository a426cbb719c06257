' Holds the budget-upload settings a user edits against the active workbook. For each dimension it
' keeps a range string and a detail choice, plus the account code/name flag and a list of custom
' segments. Setters raise PropertyChanged so bound views and validators see changes, and read-only
' properties derive validation results, header counts and emptiness from the same backing fields.
' Selection changes in the host application are passed on as SelectionChange events carrying the
' selected address, from construction until Dispose removes the handler. Copy snapshots the
' current values into a separate BudgetUploadSettings object.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class BudgetUploadSettingsViewModel
Implements IBudgetUploadSheetSettingsViewModel, IDisposable

#Region " Private Members "

''' <summary>
''' Host application, kept so Dispose can detach the selection handler and IsMultiSelect can query
''' its windows.
''' </summary>
Private _application As IApplication
    ''' <summary>
    ''' Sheet that was active at construction; only the constructor assigns it, and its Parent name
    ''' decides which selection changes are passed on.
    ''' </summary>
    Private _currentWorksheet As IWorksheet
    ''' <summary>
    ''' Range strings, one per dimension; each pairs with a detail field below and feeds IsEmpty and
    ''' Copy, and most also feed an *IsRequired check.
    ''' </summary>
    Private _accounts As String
    Private _budgetCategory As String
    Private _classes As String
    Private _customers As String
    Private _departments As String
    Private _locations As String
    Private _periods As String
    Private _subsidiaries As String
Private _jobs As String
Private _items As String

    ''' <summary>
    ''' One flag backs both IsAccountCode and IsAccountName, so the two properties are always
    ''' opposites.
    ''' </summary>
    Private _isAccountCode As Boolean
    ''' <summary>
    ''' Detail choices, expected to be DetailList entries; GetHeaderCount counts those that equal a
    ''' header text.
    ''' </summary>
    Private _accountDetail As String
    Private _categoryDetail As String
    Private _classDetail As String
    Private _customerDetail As String
    Private _departmentDetail As String
    Private _locationDetail As String
    Private _periodDetail As String
    Private _subsidiaryDetail As String
Private _jobDetail As String
Private _itemDetail As String

''' <summary>
''' Starts as an empty list so GetHeaderCount, IsEmpty and Copy can enumerate custom segments before
''' any are assigned.
''' </summary>
Private _customSegments = New List(Of BudgetUploadFieldDefinition)

#End Region


#Region " Events "

Public Event SelectionChange(sender As Object, e As SelectionChangeEventArgs) Implements IBudgetUploadSheetSettingsViewModel.SelectionChange
Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region " Constructor "

''' <summary>
''' Captures the active sheet once and subscribes to the application's selection event; the
''' subscription lasts until Dispose, so callers must dispose to detach this instance from the
''' application.
''' </summary>
Public Sub New(application As IApplication)
_application = application
_currentWorksheet = application.ActiveSheet

AddHandler application.SheetSelectionChange, AddressOf SelectionChanged

End Sub

#End Region


#Region " Public Properties "

Public Property Subsidiaries As String Implements IBudgetUploadSheetSettingsViewModel.Subsidiaries
Get
Return _subsidiaries
End Get
Set(value As String)
_subsidiaries = value
OnPropertyChanged("Subsidiaries")
End Set
End Property

Public Overridable Property Periods As String Implements IBudgetUploadSheetSettingsViewModel.Periods
Get
Return _periods
End Get
Set(value As String)
' Unlike the other range setters, this one raises PropertyChanged only when the value actually
' changes.
If Not Object.Equals(_periods, value) Then
	_periods = value
	OnPropertyChanged("Periods")
End If
End Set
End Property

Public Overridable Property Accounts As String Implements IBudgetUploadSheetSettingsViewModel.Accounts
Get
Return _accounts
End Get
Set(value As String)
_accounts = value
OnPropertyChanged("Accounts")
End Set
End Property

Public Property BudgetCategory As String Implements IBudgetUploadSheetSettingsViewModel.BudgetCategory
Get
Return _budgetCategory
End Get
Set(value As String)
_budgetCategory = value
OnPropertyChanged("BudgetCategory")
End Set
End Property

Public Property Classes As String Implements IBudgetUploadSheetSettingsViewModel.Classes
Get
Return _classes
End Get
Set(value As String)
_classes = value
OnPropertyChanged("Classes")
End Set
End Property

Public Property Customers As String Implements IBudgetUploadSheetSettingsViewModel.Customers
Get
Return _customers
End Get
Set(value As String)
_customers = value
OnPropertyChanged("Customers")
End Set
End Property

Public Property Departments As String Implements IBudgetUploadSheetSettingsViewModel.Departments
Get
Return _departments
End Get
Set(value As String)
_departments = value
OnPropertyChanged("Departments")
End Set
End Property

Public Property Locations As String Implements IBudgetUploadSheetSettingsViewModel.Locations
Get
Return _locations
End Get
Set(value As String)
_locations = value
OnPropertyChanged("Locations")
End Set
End Property

Public Property Jobs As String Implements IBudgetUploadSheetSettingsViewModel.Jobs
Get
Return _jobs
End Get
Set(value As String)
_jobs = value
OnPropertyChanged("Jobs")
End Set
End Property
Public Property Items As String Implements IBudgetUploadSheetSettingsViewModel.Items
Get
Return _items
End Get
Set(value As String)
_items = value
OnPropertyChanged("Items")
End Set
End Property
<MustBeTrue(ErrorMessage:="A range has been set for Customers and Projects. NetSuite Budget records only allow for a customer or project, please remove one of selections.")>
    Public ReadOnly Property CustomerJobIsValid As Boolean
        Get
            ' True unless both Jobs and Customers hold a non-blank range, where blank means
            ' Nothing, empty or whitespace; for example Jobs "A1:A5" with Customers "" passes,
            ' while both set fails.
            Return (String.IsNullOrWhiteSpace(_jobs) AndAlso String.IsNullOrWhiteSpace(_customers)) Or (String.IsNullOrWhiteSpace(_jobs) AndAlso Not String.IsNullOrWhiteSpace(_customers)) Or (Not String.IsNullOrWhiteSpace(_jobs) AndAlso String.IsNullOrWhiteSpace(_customers))
        End Get
    End Property

    Public Property IsAccountCode As Boolean Implements IBudgetUploadSheetSettingsViewModel.IsAccountCode
        Get
Return _isAccountCode
End Get
Set(value As Boolean)
_isAccountCode = value
OnPropertyChanged("IsAccountCode")
End Set
End Property

Public Property IsAccountName As Boolean Implements IBudgetUploadSheetSettingsViewModel.IsAccountName
Get
' Read through the shared flag, so setting either IsAccountCode or IsAccountName flips the other.
Return Not _isAccountCode
End Get
Set(value As Boolean)
_isAccountCode = Not value
OnPropertyChanged("IsAccountName")
End Set
End Property

Public ReadOnly Property IsMultiSelect As Boolean Implements IBudgetUploadSheetSettingsViewModel.IsMultiSelect
Get
Dim result As Boolean = False
' With no open windows ActiveWindow is never touched and the result stays False; otherwise more
' than one selected sheet counts as multi-select.
If _application.Windows.Count > 0 Then
	result = _application.ActiveWindow.SelectedSheets.Count > 1
End If

Return result
End Get
End Property

    Public ReadOnly Property IsOneWorld As Boolean Implements IBudgetUploadSheetSettingsViewModel.IsOneWorld
        Get
            Return RegistryManager.IsOneWorld
        End Get
    End Property

    Public Property JobDetail As String Implements IBudgetUploadSheetSettingsViewModel.JobDetail
Get
Return _jobDetail
End Get
Set(value As String)
' Detail setters compare with Object.Equals, so reassigning the current value raises no
' notification.
If Not Object.Equals(value, _jobDetail) Then
	_jobDetail = value
	OnPropertyChanged("JobDetail")
	ClearProperty("JobDetail", value)
End If
End Set
End Property

Public Property AccountDetail As String Implements IBudgetUploadSheetSettingsViewModel.AccountDetail
Get
Return _accountDetail
End Get
Set(value As String)
If Not Object.Equals(value, _accountDetail) Then
	_accountDetail = value
	OnPropertyChanged("AccountDetail")
	ClearProperty("AccountDetail", value)
End If
End Set
End Property

Public Property CategoryDetail As String Implements IBudgetUploadSheetSettingsViewModel.CategoryDetail
Get
Return _categoryDetail
End Get
Set(value As String)
If Not Object.Equals(value, _categoryDetail) Then
	_categoryDetail = value
	OnPropertyChanged("CategoryDetail")
	ClearProperty("CategoryDetail", value)
End If
End Set
End Property

Public Property ClassDetail As String Implements IBudgetUploadSheetSettingsViewModel.ClassDetail
Get
Return _classDetail
End Get
Set(value As String)
If Not Object.Equals(value, _classDetail) Then
	_classDetail = value
	OnPropertyChanged("ClassDetail")
	ClearProperty("ClassDetail", value)
End If
End Set
End Property

Public Property CustomerDetail As String Implements IBudgetUploadSheetSettingsViewModel.CustomerDetail
Get
Return _customerDetail
End Get
Set(value As String)
If Not Object.Equals(value, _customerDetail) Then
	_customerDetail = value
	OnPropertyChanged("CustomerDetail")
	ClearProperty("CustomerDetail", value)
End If
End Set
End Property

Public Property DepartmentDetail As String Implements IBudgetUploadSheetSettingsViewModel.DepartmentDetail
Get
Return _departmentDetail
End Get
Set(value As String)
If Not Object.Equals(value, _departmentDetail) Then
	_departmentDetail = value
	OnPropertyChanged("DepartmentDetail")
	ClearProperty("DepartmentDetail", value)
End If
End Set
End Property

Public Property LocationDetail As String Implements IBudgetUploadSheetSettingsViewModel.LocationDetail
Get
Return _locationDetail
End Get
Set(value As String)
If Not Object.Equals(value, _locationDetail) Then
	_locationDetail = value
	OnPropertyChanged("LocationDetail")
	ClearProperty("LocationDetail", value)
End If
End Set
End Property

Public Property PeriodDetail As String Implements IBudgetUploadSheetSettingsViewModel.PeriodDetail
Get
Return _periodDetail
End Get
Set(value As String)
If Not Object.Equals(value, _periodDetail) Then
	_periodDetail = value
	OnPropertyChanged("PeriodDetail")
	ClearProperty("PeriodDetail", value)
End If
End Set
End Property

Public Property SubsidiaryDetail As String Implements IBudgetUploadSheetSettingsViewModel.SubsidiaryDetail
Get
Return _subsidiaryDetail
End Get
Set(value As String)
' Unlike most detail setters, this one and ItemDetail assign and notify even when the value is
' unchanged.
_subsidiaryDetail = value
OnPropertyChanged("SubsidiaryDetail")
ClearProperty("SubsidiaryDetail", value)
End Set
End Property

Public Property ItemDetail As String Implements IBudgetUploadSheetSettingsViewModel.ItemDetail
Get
Return _itemDetail
End Get
Set(value As String)
_itemDetail = value

OnPropertyChanged("ItemDetail")

ClearProperty("ItemDetail", value)
End Set
End Property

    ''' <summary>
    ''' The setter replaces the whole collection; it must not be set to Nothing because
    ''' GetHeaderCount, IsEmpty and Copy enumerate it without a check.
    ''' </summary>
    Public Property CustomSegments As IEnumerable(Of IBudgetUploadFieldDefinition) Implements IBudgetUploadSheetSettingsViewModel.CustomSegments
        Get
            Return _customSegments
        End Get
        Set(value As IEnumerable(Of IBudgetUploadFieldDefinition))
            _customSegments = value
        End Set
    End Property

Public ReadOnly Property DetailList As IEnumerable(Of String) Implements IBudgetUploadSheetSettingsViewModel.DetailList
Get
' The empty entry matches neither header text, so a field left blank counts toward neither
' TotalColumnHeaders nor TotalRowHeaders and makes its *IsRequired check pass.
Return {"", "Column Headers", "Row Headers"}
End Get
End Property

Public Overridable ReadOnly Property TotalColumnHeaders As Integer Implements IBudgetUploadSheetSettingsViewModel.TotalColumnHeaders
Get
Return GetHeaderCount("Column Headers")
End Get
End Property
Public Overridable ReadOnly Property TotalRowHeaders As Integer Implements IBudgetUploadSheetSettingsViewModel.TotalRowHeaders
Get
Return GetHeaderCount("Row Headers")
End Get
End Property

''' <summary>
''' Counts the ten fixed detail properties plus every custom segment whose Detail equals headerText.
''' Example: AccountDetail and PeriodDetail set to "Column Headers" plus one segment with that
''' Detail give TotalColumnHeaders 3, and TotalRowHeaders 0 if nothing is on rows.
''' </summary>
Private Function GetHeaderCount(headerText As String)

Dim total As Integer = 0

If AccountDetail = headerText Then
total = total + 1
End If
If CategoryDetail = headerText Then
total = total + 1
End If
If ClassDetail = headerText Then
total = total + 1
End If
If CustomerDetail = headerText Then
total = total + 1
End If
If DepartmentDetail = headerText Then
total = total + 1
End If
If LocationDetail = headerText Then
total = total + 1
End If
If PeriodDetail = headerText Then
total = total + 1
End If
If SubsidiaryDetail = headerText Then
total = total + 1
End If
If JobDetail = headerText Then
total = total + 1
End If
If ItemDetail = headerText Then
total = total + 1
End If

For Each item In CustomSegments

If (item.Detail = headerText) Then
	total = total + 1
End If

Next

Return total
End Function

#End Region

#Region " Public Properties - with conditional validation "


''' <summary>
''' True means the detail/range pairing is satisfied: it is True when the detail is blank, or when a
''' detail is chosen and the matching range is non-blank. For example ItemDetail "Row Headers" with
''' Items "" yields False. The properties below follow the same pattern.
''' </summary>
Public Overridable ReadOnly Property ItemIsRequired As Boolean
Get
Dim hasRange As Boolean = True
If Not String.IsNullOrWhiteSpace(_itemDetail) Then
	hasRange = Not String.IsNullOrWhiteSpace(_items)
End If
Return hasRange
End Get
End Property

Public Overridable ReadOnly Property JobIsRequired As Boolean
Get
Dim hasRange As Boolean = True
If Not String.IsNullOrWhiteSpace(_jobDetail) Then
	hasRange = Not String.IsNullOrWhiteSpace(_jobs)
End If
Return hasRange
End Get
End Property

Public Overridable ReadOnly Property CustomerIsRequired As Boolean
Get
Dim hasRange As Boolean = True
If Not String.IsNullOrWhiteSpace(_customerDetail) Then
	hasRange = Not String.IsNullOrWhiteSpace(_customers)
End If
Return hasRange
End Get
End Property
Public Overridable ReadOnly Property DepartmentIsRequired As Boolean
Get
Dim hasRange As Boolean = True
If Not String.IsNullOrWhiteSpace(_departmentDetail) Then
	hasRange = Not String.IsNullOrWhiteSpace(_departments)
End If
Return hasRange
End Get
End Property
Public Overridable ReadOnly Property LocationIsRequired As Boolean
Get
Dim hasRange As Boolean = True
If Not String.IsNullOrWhiteSpace(_locationDetail) Then
	hasRange = Not String.IsNullOrWhiteSpace(_locations)
End If
Return hasRange
End Get
End Property
Public Overridable ReadOnly Property ClassIsRequired As Boolean
Get
Dim hasRange As Boolean = True
If Not String.IsNullOrWhiteSpace(_classDetail) Then
	hasRange = Not String.IsNullOrWhiteSpace(_classes)
End If
Return hasRange
End Get
End Property

Public Overridable ReadOnly Property SubsidiaryIsRequired As Boolean
Get
Dim hasRange As Boolean = True
If Not String.IsNullOrWhiteSpace(_subsidiaryDetail) Then
	hasRange = Not String.IsNullOrWhiteSpace(_subsidiaries)
End If
Return hasRange
End Get
End Property

''' <summary>
''' When IsOneWorld is False this always passes; otherwise it needs a non-blank Subsidiaries range,
''' whatever SubsidiaryDetail holds.
''' </summary>
Public Overridable ReadOnly Property SubsidiaryRequired As Boolean Implements IBudgetUploadSheetSettingsViewModel.SubsidiaryRequired
Get
If Me.IsOneWorld Then
	Return Not String.IsNullOrWhiteSpace(_subsidiaries)
End If

Return True
End Get
End Property

Public ReadOnly Property IsEmpty As Boolean Implements IBudgetUploadSheetSettingsViewModel.IsEmpty
Get
' Collects the ten range/detail pairs, then each segment's Value and Detail, and reports empty
' only when every collected value is blank.
Dim outVals As New List(Of String)({Accounts, AccountDetail,
								BudgetCategory, CategoryDetail,
								Classes, ClassDetail,
								Customers, CustomerDetail,
								Departments, DepartmentDetail,
								Locations, LocationDetail,
								Periods, PeriodDetail,
								Subsidiaries, SubsidiaryDetail,
								Jobs, JobDetail,
								Items, ItemDetail
								})

Dim custVals As New List(Of String)

For Each segment In CustomSegments
	custVals.Add(segment.Value)
	custVals.Add(segment.Detail)
Next

' TrueForAll returns True on an empty list, so with no custom segments only the fixed fields
' decide the result.
Dim nullItem = Function(val) String.IsNullOrWhiteSpace(val)

If outVals.ToList.TrueForAll(nullItem) AndAlso custVals.TrueForAll(nullItem) Then
	Return True
End If

Return False
End Get
End Property

#End Region

#Region " Private Subroutines "

Protected Overridable Sub OnSelectionChanged(e As SelectionChangeEventArgs) Implements IBudgetUploadSheetSettingsViewModel.OnSelectionChanged
RaiseEvent SelectionChange(Me, e)
End Sub
Protected Sub OnPropertyChanged(name As String)
RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
End Sub

Private Sub SelectionChanged(sh As IWorksheet, target As IRange)
' Passes on only selections whose sheet has the same Parent name, ignoring case, as the sheet
' active at construction; the address comes from the range's AsRefEditRange form.
If sh.Parent.Name.Equals(_currentWorksheet.Parent.Name, StringComparison.OrdinalIgnoreCase) Then
Dim address As String = target.AsRefEditRange.Address
OnSelectionChanged(New SelectionChangeEventArgs(address))
End If
End Sub

Private Sub ClearProperty(propertyName As String, detail As String)

End Sub

#End Region

#Region " IDisposable Members "

Private disposedValue As Boolean ' To detect redundant calls

' IDisposable
Protected Overridable Sub Dispose(disposing As Boolean)
' The handler is removed only on the first explicit dispose; later calls skip this block.
If Not Me.disposedValue Then
If disposing Then
	RemoveHandler _application.SheetSelectionChange, AddressOf SelectionChanged
End If
End If
Me.disposedValue = True
End Sub

Public Sub Dispose() Implements IDisposable.Dispose
Me.Dispose(True)
GC.SuppressFinalize(Me)
End Sub

#End Region

#Region " Public Functions "
''' <summary>
''' Builds a separate BudgetUploadSettings snapshot. String.Copy throws ArgumentNullException for
''' Nothing, so every string property and each segment's Name, Detail and Value must be non-Nothing
''' before calling.
''' </summary>
Public Function Copy() As IBudgetUploadSheetSettings
Dim settings As New BudgetUploadSettings

With settings
.Accounts = String.Copy(Me.Accounts)
.AccountDetail = String.Copy(Me.AccountDetail)
.BudgetCategory = String.Copy(Me.BudgetCategory)
.CategoryDetail = String.Copy(Me.CategoryDetail)
.ClassDetail = String.Copy(Me.ClassDetail)
.Classes = String.Copy(Me.Classes)
.CustomerDetail = String.Copy(Me.CustomerDetail)
.Customers = String.Copy(Me.Customers)
.DepartmentDetail = String.Copy(Me.DepartmentDetail)
.Departments = String.Copy(Me.Departments)
.IsAccountCode = Me.IsAccountCode
.LocationDetail = String.Copy(Me.LocationDetail)
.Locations = String.Copy(Me.Locations)
.PeriodDetail = String.Copy(Me.PeriodDetail)
.Periods = String.Copy(Me.Periods)
.Subsidiaries = String.Copy(Me.Subsidiaries)
.SubsidiaryDetail = String.Copy(Me.SubsidiaryDetail)
.Jobs = String.Copy(Me.Jobs)
            .JobDetail = String.Copy(Me.JobDetail)
            .Items = String.Copy(Me.Items)
            .ItemDetail = String.Copy(Me.ItemDetail)

            ' Segments are rebuilt as new BudgetUploadFieldDefinition objects, so later edits to
            ' this view model's segments do not reach the copy.
            Dim customSegments As New List(Of BudgetUploadFieldDefinition)

            For Each segment In Me.CustomSegments
	Dim def As New BudgetUploadFieldDefinition With {
				.Name = String.Copy(segment.Name),
				.Detail = String.Copy(segment.Detail),
				.Value = String.Copy(segment.Value)
	}

	customSegments.Add(def)

Next
.CustomSegments = customSegments
End With

        Return settings
End Function
#End Region

End Class
