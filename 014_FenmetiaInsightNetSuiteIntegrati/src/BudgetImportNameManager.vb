' Stores and reads budget-upload settings as Excel defined names: for each dimension, a name that
' refers to a range and a string-constant "detail" name, plus a per-sheet account-code flag and
' numbered name/range/detail triples for custom segments. Reads resolve names with Evaluate on a
' given worksheet or the application, and converted or returned ranges are disposed by whoever
' ends up holding them. Writes and address conversions act on the held `_worksheet`, which the
' multi-sheet paths retarget for a while and then restore. `Load` snapshots the settings as a
' baseline, and `SaveToWorksheet` rewrites only the names whose value differs from it, so a load
' must come before a sheet save. Two workbook-level names record the selected sheets and the
' exclude-hidden-cells choice.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Imports Fenmetia.Insight.Interfaces.Excel

Friend Class BudgetImportNameManager
    Implements IBudgetImportNameManager

    ''' <summary>
    ''' Used for workbook-level evaluation, the active window's sheet selection and the active
    ''' workbook.
    ''' </summary>
    Private _application As IApplication
    ''' <summary>
    ''' Target for every name write and for `ConvertToRange` evaluation; multi-sheet methods swap it
    ''' per sheet and put the earlier value back afterwards.
    ''' </summary>
    Private _worksheet As IWorksheet

    ''' <summary>
    ''' Declared without `As`, so this and the key fields below are typed Object; that is why `CStr`
    ''' is needed where a String parameter is required.
    ''' </summary>
    Private _prefix = "xdif"

    Private _budgetUploadSuffix = "BudgetUpload"

    ''' <summary>
    ''' Each key is prefix + dimension + suffix, so every per-dimension key ends with
    ''' `_budgetUploadSuffix`.
    ''' </summary>
    Private _accountName = _prefix & "Account" & _budgetUploadSuffix
    Private _categoryName = _prefix & "Category" & _budgetUploadSuffix
    Private _customerName = _prefix & "Customer" & _budgetUploadSuffix
    Private _className = _prefix & "Class" & _budgetUploadSuffix
    Private _departmentName = _prefix & "Department" & _budgetUploadSuffix
    Private _isAccountCode = _prefix & "IsAccountCode" & _budgetUploadSuffix
    Private _locationName = _prefix & "Location" & _budgetUploadSuffix
    Private _periodName = _prefix & "Period" & _budgetUploadSuffix
    Private _subsidiaryName = _prefix & "Subsidiary" & _budgetUploadSuffix
    Private _jobName = _prefix & "Job" & _budgetUploadSuffix
    Private _itemName = _prefix & "Item" & _budgetUploadSuffix

    Private _accountNameDetail = _prefix & "AccountDetail" & _budgetUploadSuffix
    Private _categoryNameDetail = _prefix & "CategoryDetail" & _budgetUploadSuffix
    Private _classNameDetail = _prefix & "ClassDetail" & _budgetUploadSuffix
    Private _customerNameDetail = _prefix & "CustomerDetail" & _budgetUploadSuffix
    Private _departmentNameDetail = _prefix & "DepartmentDetail" & _budgetUploadSuffix
    Private _isAccountCodeDetail = _prefix & "IsAccountCodeDetail" & _budgetUploadSuffix
    Private _locationNameDetail = _prefix & "LocationDetail" & _budgetUploadSuffix
    Private _periodNameDetail = _prefix & "PeriodDetail" & _budgetUploadSuffix
    Private _subsidiaryNameDetail = _prefix & "SubsidiaryDetail" & _budgetUploadSuffix
    Private _jobNameDetail = _prefix & "JobDetail" & _budgetUploadSuffix
    Private _itemNameDetail = _prefix & "ItemDetail" & _budgetUploadSuffix

    ''' <summary>
    ''' These three are bases with no suffix; saved names insert a two-digit index and the suffix
    ''' after them.
    ''' </summary>
    Private _customSegmentName = $"{_prefix}CustomSegmentName"
    Private _customSegmentRange = $"{_prefix}CustomSegmentRange"
    Private _customSegmentDetail = $"{_prefix}CustomSegmentDetail"

    Private _selectedSheetsName = _prefix & "SelectedSheets" & _budgetUploadSuffix
    Private _excludeHiddenCellsName = _prefix & "ExcludeHidden" & _budgetUploadSuffix

    ''' <summary>
    ''' The two workbook-level keys that `Save` clears and writes again.
    ''' </summary>
    Private _budgetUploadNames As String() = {_selectedSheetsName, _excludeHiddenCellsName}

    ''' <summary>
    ''' Baseline snapshot taken by `Load`; `SaveToWorksheet` compares each new value with it, and
    ''' fails if no load has set it.
    ''' </summary>
    Private _budgetUploadSettings As IBudgetUploadSheetSettings

    ''' <summary>
    ''' The worksheet passed here is the default write target until a multi-sheet method retargets
    ''' it.
    ''' </summary>
    Public Sub New(application As IApplication, worksheet As IWorksheet)

        _application = application
        _worksheet = worksheet
    End Sub

    Public Function DeleteName(name As String) As Boolean Implements IBudgetImportNameManager.DeleteName
        Return DeleteNames({name})
    End Function

    ''' <summary>
    ''' Matches by substring, not equality, so one key removes every name whose text contains it,
    ''' whatever precedes it. The loop runs from the last index down because each deletion shifts
    ''' the positions of the names after it. Returns True if at least one name was deleted, and
    ''' False for an empty key list or no match.
    ''' </summary>
    Public Function DeleteNames(names As IEnumerable(Of String)) As Boolean Implements IBudgetImportNameManager.DeleteNames

        Dim changed = False

        For i = _worksheet.Names.Count - 1 To 0 Step -1
            ' The wrapper for each name is disposed whether or not it is deleted.
            Using name = _worksheet.Names(i)

                If names.Any(Function(item) name.Name.Contains(item)) Then
                    name.Delete()
                    changed = True
                End If
            End Using

        Next i

        Return changed
    End Function

    Public Function DeleteBudgetUploadNames() As Boolean Implements IBudgetImportNameManager.DeleteBudgetUploadNames

        Return DeleteNames(_budgetUploadNames)
    End Function

    ''' <summary>
    ''' With several sheets selected it returns False and deletes nothing. Otherwise it removes
    ''' every name on the held worksheet containing the suffix, which covers all per-dimension keys
    ''' and the indexed custom-segment names.
    ''' </summary>
    Public Function DeleteBudgetUploadSettingNames() As Boolean Implements IBudgetImportNameManager.DeleteBudgetUploadSettingNames
        If _application.ActiveWindow.SelectedSheets.Count > 1 Then Return False
        Return DeleteName(_budgetUploadSuffix)
    End Function

    ''' <summary>
    ''' Evaluates the name's stored formula text through its application; only a String result is
    ''' kept, so numbers, Booleans and error values come back as an empty string.
    ''' </summary>
    Public Function GetValueString(name As IName) As String Implements IBudgetImportNameManager.GetValueString

        Dim value = name.Application.Evaluate(name.Value)

        If Not TypeOf value Is String Then
            value = String.Empty
        End If

        Return CStr(value)
    End Function

    ''' <summary>
    ''' Gives the absolute A1 address of the range the name refers to, for example "$B$2:$B$10". It
    ''' returns an empty string when there is no range, and disposes the range before returning.
    ''' </summary>
    Public Function GetAddress(name As IName) As String Implements IBudgetImportNameManager.GetAddress

        Using value = name.RefersToRange
            If value IsNot Nothing Then
                Return value.Address(ReferenceStyle:=xlReferenceStyle.xlA1, RowAbsolute:=True, ColumnAbsolute:=True)
            End If
        End Using

        Return String.Empty
    End Function

    ''' <summary>
    ''' Resolves the name in the given sheet's scope through `GetRange` and formats it as in the
    ''' overload above; the range is disposed and only the text is returned.
    ''' </summary>
    Public Function GetAddress(worksheet As IWorksheet, name As String) As String Implements IBudgetImportNameManager.GetAddress
        Using value = GetRange(worksheet, name)
            If value IsNot Nothing Then
                Return value.Address(ReferenceStyle:=xlReferenceStyle.xlA1, RowAbsolute:=True, ColumnAbsolute:=True)
            End If
        End Using

        Return String.Empty
    End Function

    ''' <summary>
    ''' True when the name contains any of the three custom-segment bases and ends with the suffix,
    ''' e.g. "Sheet1!xdifCustomSegmentRange02BudgetUpload".
    ''' </summary>
    Public Function NameIsCustomSegment(name As String) As Boolean
        Return (name.Contains(_customSegmentName) Or name.Contains(_customSegmentRange) Or name.Contains(_customSegmentDetail)) And name.EndsWith(_budgetUploadSuffix)
    End Function

    ''' <summary>
    ''' Takes the digits just before the suffix in the first match; for
    ''' "xdifCustomSegmentDetail03BudgetUpload" the group is "03" and the result is 3. It returns -1
    ''' when no digits precede the suffix.
    ''' </summary>
    Private Function GetCustomSegmentIndex(name As String) As Integer

        Dim index = -1

        Dim match = Global.System.Text.RegularExpressions.Regex.Match(name, $"(\d+){_budgetUploadSuffix}")
        Dim number = match.Groups(1).Value
        If Not String.IsNullOrWhiteSpace(number) Then
            index = Integer.Parse(number)
        End If

        Return index
    End Function

    ''' <summary>
    ''' Evaluates each stored custom-segment address into a range. `_worksheet` is swapped to the
    ''' given sheet because `ConvertToRange` evaluates against it, and the `Finally` puts it back
    ''' even if a conversion throws. A definition with an empty address yields a Nothing range. The
    ''' returned ranges are not disposed here.
    ''' </summary>
    Private Function GetCustomSegmentRanges(worksheet As IWorksheet) As IEnumerable(Of CustomSegmentRange)
        Dim result As New List(Of CustomSegmentRange)

        Dim fieldDefinitions = GetBudgetUploadFieldDefinitions(worksheet)

        Dim oldWorksheet = _worksheet
        _worksheet = worksheet
        Try
            For Each field In fieldDefinitions
                Dim itemRange = New CustomSegmentRange With {.Name = field.Name,
                                                             .Range = CType(ConvertToRange(field.Value), IRange)}
                result.Add(itemRange)
            Next
        Finally
            _worksheet = oldWorksheet
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Groups the up to three names sharing an index into one definition: the Name part fills
    ''' `Name`, the Range part fills `Value` with its absolute address, and the Detail part fills
    ''' `Detail`. Names whose index cannot be parsed are skipped, and a definition can be left
    ''' partly filled if one of its names is missing.
    ''' </summary>
    Public Function GetBudgetUploadFieldDefinitions(worksheet As IWorksheet) As IEnumerable(Of IBudgetUploadFieldDefinition)
        Dim result As New Dictionary(Of Integer, BudgetUploadFieldDefinition)

        For Each name In worksheet.Names.Where(Function(n) NameIsCustomSegment(n.Name))

            Dim index = GetCustomSegmentIndex(name.Name)

            'no index found
            If index = -1 Then

                Continue For

            End If

            ' `TryGetValue` reuses the definition when another name with the same index was met
            ' earlier, so the order in which the three names are listed does not matter.
            Dim definition As BudgetUploadFieldDefinition = Nothing

            'found but don't have a definition, create new
            If Not result.TryGetValue(index, definition) Then
                definition = New BudgetUploadFieldDefinition
                result.Add(index, definition)
            End If

            If name.Name.Contains(_customSegmentName) Then
                definition.Name = GetValueString(name)
            End If

            If name.Name.Contains(_customSegmentRange) Then
                definition.Value = GetAddress(name)
            End If

            If name.Name.Contains(_customSegmentDetail) Then
                definition.Detail = GetValueString(name)
            End If

        Next

        Return result.Values
    End Function

    Public Function GetItemAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetItemAddress
        Return GetAddress(worksheet, _itemName)
    End Function

    Public Function GetAccountAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetAccountAddress
        Return GetAddress(worksheet, _accountName)
    End Function

    Public Function GetCategoryAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetCategoryAddress
        Return GetAddress(worksheet, _categoryName)
    End Function

    Public Function GetClassAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetClassAddress
        Return GetAddress(worksheet, _className)
    End Function

    Public Function GetCustomerAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetCustomerAddress
        Return GetAddress(worksheet, _customerName)
    End Function

    Public Function GetDepartmentAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetDepartmentAddress
        Return GetAddress(worksheet, _departmentName)
    End Function

    Public Function GetLocationAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetLocationAddress
        Return GetAddress(worksheet, _locationName)
    End Function

    Public Function GetPeriodAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetPeriodAddress
        Return GetAddress(worksheet, _periodName)
    End Function

    Public Function GetSubsidiaryAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetSubsidiaryAddress
        Return GetAddress(worksheet, _subsidiaryName)
    End Function

    Public Function GetJobAddress(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetJobAddress
        Return GetAddress(worksheet, _jobName)
    End Function

    Public Function GetItemRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetItemRange
        Return GetRange(worksheet, _itemName)
    End Function

    Public Function GetAccountRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetAccountRange
        Return GetRange(worksheet, _accountName)
    End Function

    Public Function GetCategoryRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetCategoryRange
        Return GetRange(worksheet, _categoryName)
    End Function

    Public Function GetClassRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetClassRange
        Return GetRange(worksheet, _className)
    End Function

    Public Function GetCustomerRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetCustomerRange
        Return GetRange(worksheet, _customerName)
    End Function

    Public Function GetPeriodRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetPeriodRange
        Return GetRange(worksheet, _periodName)
    End Function

    Public Function GetDepartmentRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetDepartmentRange
        Return GetRange(worksheet, _departmentName)
    End Function

    Public Function GetLocationRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetLocationRange
        Return GetRange(worksheet, _locationName)
    End Function

    Public Function GetSubsidiaryRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetSubsidiaryRange
        Return GetRange(worksheet, _subsidiaryName)
    End Function

    Public Function GetJobRange(worksheet As IWorksheet) As IRange Implements IBudgetImportNameManager.GetJobRange
        Return GetRange(worksheet, _jobName)
    End Function

    ''' <summary>
    ''' A value that does not parse as True or False, such as a missing name, falls back to True
    ''' rather than False.
    ''' </summary>
    Public Function GetIsAccountCode(worksheet As IWorksheet) As Boolean Implements IBudgetImportNameManager.GetIsAccountCode
        Dim result As Boolean
        If Not Boolean.TryParse(worksheet.Evaluate(_isAccountCode), result) Then
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the workbook-level selected-sheets name, which `Save` writes as an array of sheet
    ''' names; when the result is not enumerable, an empty list is returned.
    ''' </summary>
    Public Function GetSelectedSheets() As IEnumerable(Of String)
        Dim result As IEnumerable(Of String) = New List(Of String)

        Dim value = _application.Evaluate(_selectedSheetsName)

        If TypeOf value Is IEnumerable Then
            Dim list = CType(value, IEnumerable)
            result = list.OfType(Of String).ToList()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same fallback as `GetIsAccountCode`: anything that does not parse as a Boolean gives True.
    ''' </summary>
    Public Function GetExcludeHiddenCells() As Boolean
        Dim result As Boolean
        If Not Boolean.TryParse(_application.Evaluate(_excludeHiddenCellsName), result) Then
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Evaluating in the worksheet's context resolves names scoped to that sheet; any non-range
    ''' result becomes Nothing. The caller owns and must dispose a returned range.
    ''' </summary>
    Public Function GetRange(worksheet As IWorksheet, name As String) As IRange Implements IBudgetImportNameManager.GetRange
        Dim value = worksheet.Evaluate(name)

        If Not TypeOf value Is IRange Then
            value = Nothing
        End If

        Return value
    End Function

    ''' <summary>
    ''' Non-string results, including error values for missing names, become an empty string.
    ''' </summary>
    Public Function GetDetail(worksheet As IWorksheet, name As String) As String Implements IBudgetImportNameManager.GetDetail
        Dim value = worksheet.Evaluate(name)

        If Not TypeOf value Is String Then
            value = String.Empty
        End If

        Return CStr(value)
    End Function

    Public Function GetAccountDetails(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetAccountDetails
        Return GetDetail(worksheet, _accountNameDetail)
    End Function

    Public Function GetCategoryDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetCategoryDetail
        Return GetDetail(worksheet, _categoryNameDetail)
    End Function

    Public Function GetClassDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetClassDetail
        Return GetDetail(worksheet, _classNameDetail)
    End Function

    Public Function GetCustomerDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetCustomerDetail
        Return GetDetail(worksheet, _customerNameDetail)
    End Function

    Public Function GetDepartmentDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetDepartmentDetail
        Return GetDetail(worksheet, _departmentNameDetail)
    End Function

    Public Function GetLocationDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetLocationDetail
        Return GetDetail(worksheet, _locationNameDetail)
    End Function

    Public Function GetPeriodDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetPeriodDetail
        Return GetDetail(worksheet, _periodNameDetail)
    End Function

    Public Function GetSubsidiaryDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetSubsidiaryDetail
        Return GetDetail(worksheet, _subsidiaryNameDetail)
    End Function

    Public Function GetJobDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetJobDetail
        Return GetDetail(worksheet, _jobNameDetail)
    End Function

    Public Function GetItemDetail(worksheet As IWorksheet) As String Implements IBudgetImportNameManager.GetItemDetail
        Return GetDetail(worksheet, _itemNameDetail)
    End Function

    ''' <summary>
    ''' Merges values across sheets: while the model value is still Nothing the first sheet's value
    ''' is copied, and later sheets keep it only if they match. Sheets with "$A$1:$A$9",
    ''' "$A$1:$A$9", "$C$1" end with "". VB passes the `With` properties `ByRef` by
    ''' copy-in/copy-out, so each property is written back after the call.
    ''' </summary>
    Private Sub SetValue(ByRef modelValue As String, sheetValue As String)
        If modelValue Is Nothing Then
            modelValue = sheetValue
        Else
            If modelValue <> sheetValue Then
                modelValue = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the view model from the sheet, then keeps a copy as the baseline that later saves
    ''' compare against.
    ''' </summary>
    Public Sub Load(worksheet As IWorksheet, budgetUploadSettings As BudgetUploadSettingsViewModel)
        LoadBudgetUploadSheetSettings(worksheet, budgetUploadSettings)

        _budgetUploadSettings = budgetUploadSettings.Copy()
    End Sub

    ''' <summary>
    ''' Does nothing unless more than one sheet is selected. Each address and detail field is merged
    ''' with `SetValue`, so the model's properties should start as Nothing for the first sheet to
    ''' seed them. The account-code flag comes from the first selected sheet only.
    ''' </summary>
    Public Sub LoadMultiSheet(budgetUploadSettings As IBudgetUploadSheetSettings)
        If _application.ActiveWindow.SelectedSheets.Count <= 1 Then Exit Sub

        Dim oldWorksheet = _worksheet
        For i As Integer = 0 To _application.ActiveWindow.SelectedSheets.Count - 1
            Dim worksheet As IWorksheet = _application.ActiveWindow.SelectedSheets.Item(i)
            ' Set for consistency with the other multi-sheet paths; the getters used here read
            ' from `worksheet` directly.
            _worksheet = worksheet
            With budgetUploadSettings

                SetValue(.Accounts, GetAccountAddress(worksheet))
                SetValue(.AccountDetail, GetAccountDetails(worksheet))
                SetValue(.BudgetCategory, GetCategoryAddress(worksheet))
                SetValue(.CategoryDetail, GetCategoryDetail(worksheet))
                SetValue(.Classes, GetClassAddress(worksheet))
                SetValue(.ClassDetail, GetClassDetail(worksheet))
                SetValue(.Customers, GetCustomerAddress(worksheet))
                SetValue(.CustomerDetail, GetCustomerDetail(worksheet))
                SetValue(.Departments, GetDepartmentAddress(worksheet))
                SetValue(.DepartmentDetail, GetDepartmentDetail(worksheet))
                SetValue(.Locations, GetLocationAddress(worksheet))
                SetValue(.LocationDetail, GetLocationDetail(worksheet))
                SetValue(.Periods, GetPeriodAddress(worksheet))
                SetValue(.PeriodDetail, GetPeriodDetail(worksheet))
                SetValue(.Subsidiaries, GetSubsidiaryAddress(worksheet))
                SetValue(.SubsidiaryDetail, GetSubsidiaryDetail(worksheet))
                SetValue(.Jobs, GetJobAddress(worksheet))
                SetValue(.JobDetail, GetJobDetail(worksheet))
                SetValue(.Items, GetItemAddress(worksheet))
                SetValue(.ItemDetail, GetItemDetail(worksheet))
                If i = 0 Then
                    .IsAccountCode = GetIsAccountCode(worksheet)
                End If

            End With

        Next
        _worksheet = oldWorksheet
    End Sub

    ''' <summary>
    ''' Overwrites every field from the sheet's names; a missing name leaves an empty address or
    ''' detail, and the account-code flag defaults to True.
    ''' </summary>
    Public Sub LoadBudgetUploadSheetSettings(worksheet As IWorksheet, budgetUploadSettings As IBudgetUploadSheetSettings) Implements IBudgetImportNameManager.LoadBudgetUploadSheetSettings

        budgetUploadSettings.Accounts = GetAccountAddress(worksheet)
        budgetUploadSettings.AccountDetail = GetAccountDetails(worksheet)
        budgetUploadSettings.BudgetCategory = GetCategoryAddress(worksheet)
        budgetUploadSettings.CategoryDetail = GetCategoryDetail(worksheet)
        budgetUploadSettings.Classes = GetClassAddress(worksheet)
        budgetUploadSettings.ClassDetail = GetClassDetail(worksheet)
        budgetUploadSettings.Customers = GetCustomerAddress(worksheet)
        budgetUploadSettings.CustomerDetail = GetCustomerDetail(worksheet)
        budgetUploadSettings.Departments = GetDepartmentAddress(worksheet)
        budgetUploadSettings.DepartmentDetail = GetDepartmentDetail(worksheet)
        budgetUploadSettings.Locations = GetLocationAddress(worksheet)
        budgetUploadSettings.LocationDetail = GetLocationDetail(worksheet)
        budgetUploadSettings.Periods = GetPeriodAddress(worksheet)
        budgetUploadSettings.PeriodDetail = GetPeriodDetail(worksheet)
        budgetUploadSettings.Subsidiaries = GetSubsidiaryAddress(worksheet)
        budgetUploadSettings.SubsidiaryDetail = GetSubsidiaryDetail(worksheet)
        budgetUploadSettings.Jobs = GetJobAddress(worksheet)
        budgetUploadSettings.JobDetail = GetJobDetail(worksheet)
        budgetUploadSettings.Items = GetItemAddress(worksheet)
        budgetUploadSettings.ItemDetail = GetItemDetail(worksheet)
        budgetUploadSettings.IsAccountCode = GetIsAccountCode(worksheet)
        budgetUploadSettings.CustomSegments = GetBudgetUploadFieldDefinitions(worksheet)

    End Sub

    ''' <summary>
    ''' Lists every worksheet of the active workbook. A sheet is marked selected only if it appears
    ''' in the stored selected-sheets list and passes validation, so an invalid sheet is always
    ''' unselected.
    ''' </summary>
    Public Sub Load(budgetUpload As IBudgetUpload) Implements IBudgetImportNameManager.Load

        With budgetUpload

            .ExcludeHiddenCells = GetExcludeHiddenCells()

            Dim selectedSheets = GetSelectedSheets()

            Dim sheets As New List(Of BudgetUploadSheet)

            For Each sheet In _application.ActiveWorkbook.Worksheets
                Dim budgetUploadSheet As New BudgetUploadSheet(sheet.Name)

                If selectedSheets.Contains(sheet.Name) Then
                    budgetUploadSheet.Selected = True
                End If

                budgetUploadSheet.IsValid = IsBudgetUploadSheetValid(sheet)

                If Not budgetUploadSheet.IsValid Then
                    budgetUploadSheet.Selected = False
                End If

                sheets.Add(budgetUploadSheet)
            Next

            .Sheets = sheets

        End With

    End Sub

    ''' <summary>
    ''' Loads the sheet into a strict view model and treats it as valid only when validation reports
    ''' no errors. Because this goes through `Load`, each call also replaces the baseline in
    ''' `_budgetUploadSettings` with that sheet's settings.
    ''' </summary>
    Private Function IsBudgetUploadSheetValid(worksheet As IWorksheet) As Boolean
        Dim model As New BudgetUploadSettingsViewModelStrict(_application)
        Load(worksheet, model)

        Dim validationState As New ModelState
        validationState.Validate(model)

        Return validationState.Errors.Count = 0
    End Function

    ''' <summary>
    ''' Removes earlier copies of the two workbook-level keys, then adds the exclude-hidden flag and
    ''' the selected sheet names as an array constant, which `GetSelectedSheets` reads back.
    ''' </summary>
    Public Sub Save(budgetUpload As IBudgetUpload) Implements IBudgetImportNameManager.Save

        With budgetUpload

            Dim excludeHiddenCells = .ExcludeHiddenCells
            Dim sheets = .Sheets

            DeleteBudgetUploadNames()

            Dim selectedSheetNames = (From sheet In .Sheets
                                     Where sheet.Selected
                                     Select sheet.Name)

            _application.ActiveWorkbook.Names.Add(_excludeHiddenCellsName, excludeHiddenCells, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _application.ActiveWorkbook.Names.Add(_selectedSheetsName, selectedSheetNames.ToArray, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        End With


    End Sub

    ''' <summary>
    ''' Writes the object graph to a memory stream with `BinaryFormatter` and returns the stream's
    ''' bytes.
    ''' </summary>
    Public Function Serialize(o As Object) As Byte()
        Using ms As New MemoryStream
            Dim formatter As New BinaryFormatter
            formatter.Serialize(ms, o)

            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Fills the ranges object with live ranges resolved in the sheet's scope; missing names give
    ''' Nothing, and the ranges are not disposed here, so the receiver owns them.
    ''' </summary>
    Public Sub LoadBudgetRanges(worksheet As IWorksheet, budgetRanges As IBudgetRanges) Implements IBudgetImportNameManager.LoadBudgetRanges

        budgetRanges.Accounts = GetAccountRange(worksheet)
        budgetRanges.Categories = GetCategoryRange(worksheet)
        budgetRanges.Classes = GetClassRange(worksheet)
        budgetRanges.Customers = GetCustomerRange(worksheet)
        budgetRanges.Departments = GetDepartmentRange(worksheet)
        budgetRanges.Locations = GetLocationRange(worksheet)
        budgetRanges.Periods = GetPeriodRange(worksheet)
        budgetRanges.Subsidiaries = GetSubsidiaryRange(worksheet)
        budgetRanges.Jobs = GetJobRange(worksheet)
        budgetRanges.Items = GetItemRange(worksheet)
        budgetRanges.CustomSegments = GetCustomSegmentRanges(worksheet)

    End Sub

    ''' <summary>
    ''' With several sheets selected the same settings are written to each one in turn by pointing
    ''' `_worksheet` at it; otherwise only the held worksheet is written.
    ''' </summary>
    Public Sub SaveBudgetUploadSheetSettings(budgetUploadSettings As IBudgetUploadSheetSettings) Implements IBudgetImportNameManager.SaveBudgetUploadSheetSettings
        If _application.ActiveWindow.SelectedSheets.Count > 1 Then
            ' The value restored afterwards is the _worksheet held before the call.
            Dim oldWorksheet As IWorksheet = _worksheet
            For Each worksheet As IWorksheet In _application.ActiveWindow.SelectedSheets
                _worksheet = worksheet
                SaveToWorksheet(budgetUploadSettings)
            Next worksheet
            _worksheet = oldWorksheet
        Else
            SaveToWorksheet(budgetUploadSettings)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the baseline with a new settings object, so the next save compares against that
    ''' object's values instead of the loaded ones.
    ''' </summary>
    Private Sub ResetBudgetUploadSettings()
        _budgetUploadSettings = New BudgetUploadSettings()
    End Sub

    ''' <summary>
    ''' Writes nothing when the value equals the baseline. When it differs, the old name is deleted
    ''' and added again only if a range exists, so clearing an address just removes the name.
    ''' </summary>
    Private Sub SaveRangeName(oldValue As String, newValue As String, range As IRange, name As String)
        If oldValue <> newValue Then
            DeleteName(name)
            If range IsNot Nothing Then
                _worksheet.Names.Add(name, range, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' As with ranges, an unchanged detail is skipped; a changed one that is blank or whitespace is
    ''' only deleted, otherwise it is stored as a string constant.
    ''' </summary>
    Private Sub SaveDetailName(oldValue As String, newValue As String, name As String)
        If oldValue <> newValue Then
            DeleteName(name)
            If Not String.IsNullOrWhiteSpace(newValue) Then
                _worksheet.Names.Add(name, newValue, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts and checks every address before changing any name, so an invalid address throws the
    ''' named "Invalid ... Range." error while the sheet's names are still untouched. Custom-segment
    ''' addresses are converted only to validate them and are disposed straight away. Range and
    ''' detail names are rewritten only where they differ from the baseline, while the account-code
    ''' name is always deleted and added again.
    ''' </summary>
    Private Sub SaveToWorksheet(budgetUploadSettings As IBudgetUploadSheetSettings)
        Dim accountsRange As IRange = Nothing
        Dim categoriesRange As IRange = Nothing
        Dim classesRange As IRange = Nothing
        Dim customersRange As IRange = Nothing
        Dim departmentsRange As IRange = Nothing
        Dim locationsRange As IRange = Nothing
        Dim periodsRange As IRange = Nothing
        Dim subsidiariesRange As IRange = Nothing
        Dim jobRange As IRange = Nothing
        Dim itemRange As IRange = Nothing

        With budgetUploadSettings

            Try

                accountsRange = ConvertToRange(.Accounts, "Account")
                categoriesRange = ConvertToRange(.BudgetCategory, "Budget Category")
                classesRange = ConvertToRange(.Classes, "Class")
                customersRange = ConvertToRange(.Customers, "Customer")
                departmentsRange = ConvertToRange(.Departments, "Department")
                locationsRange = ConvertToRange(.Locations, "Location")
                periodsRange = ConvertToRange(.Periods, "Period")
                subsidiariesRange = ConvertToRange(.Subsidiaries, "Subsidiary")
                jobRange = ConvertToRange(.Jobs, "Job")
                itemRange = ConvertToRange(.Items, "Item")
                For Each field In .CustomSegments
                    If Not String.IsNullOrWhiteSpace(field.Value) Then DisposeRanges({ConvertToRange(field.Value, field.Name)})
                Next

                SaveRangeName(_budgetUploadSettings.Accounts, .Accounts, accountsRange, _accountName)
                SaveRangeName(_budgetUploadSettings.BudgetCategory, .BudgetCategory, categoriesRange, _categoryName)
                SaveRangeName(_budgetUploadSettings.Classes, .Classes, classesRange, _className)
                SaveRangeName(_budgetUploadSettings.Customers, .Customers, customersRange, _customerName)
                SaveRangeName(_budgetUploadSettings.Departments, .Departments, departmentsRange, _departmentName)
                SaveRangeName(_budgetUploadSettings.Locations, .Locations, locationsRange, _locationName)
                SaveRangeName(_budgetUploadSettings.Periods, .Periods, periodsRange, _periodName)
                SaveRangeName(_budgetUploadSettings.Subsidiaries, .Subsidiaries, subsidiariesRange, _subsidiaryName)
                SaveRangeName(_budgetUploadSettings.Jobs, .Jobs, jobRange, _jobName)
                SaveRangeName(_budgetUploadSettings.Items, .Items, itemRange, _itemName)

                ' Deleted and added on every save regardless of the baseline, so the flag always
                ' reflects the current settings.
                DeleteName(_isAccountCode)
                _worksheet.Names.Add(_isAccountCode, .IsAccountCode, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                SaveDetailName(_budgetUploadSettings.AccountDetail, .AccountDetail, _accountNameDetail)
                SaveDetailName(_budgetUploadSettings.CategoryDetail, .CategoryDetail, _categoryNameDetail)
                SaveDetailName(_budgetUploadSettings.ClassDetail, .ClassDetail, _classNameDetail)
                SaveDetailName(_budgetUploadSettings.CustomerDetail, .CustomerDetail, _customerNameDetail)
                SaveDetailName(_budgetUploadSettings.DepartmentDetail, .DepartmentDetail, _departmentNameDetail)
                SaveDetailName(_budgetUploadSettings.LocationDetail, .LocationDetail, _locationNameDetail)
                SaveDetailName(_budgetUploadSettings.PeriodDetail, .PeriodDetail, _periodNameDetail)
                SaveDetailName(_budgetUploadSettings.SubsidiaryDetail, .SubsidiaryDetail, _subsidiaryNameDetail)
                SaveDetailName(_budgetUploadSettings.JobDetail, .JobDetail, _jobNameDetail)
                SaveDetailName(_budgetUploadSettings.ItemDetail, .ItemDetail, _itemNameDetail)

                ' Custom segments skip the baseline comparison and are always rebuilt from the
                ' full list.
                SaveCustomSegmentNames(.CustomSegments)

            Finally

                ' Runs even when a conversion or name write throws; Nothing entries are skipped by
                ' `DisposeRanges`.
                DisposeRanges({accountsRange, categoriesRange, classesRange, customersRange, departmentsRange, locationsRange, periodsRange, subsidiariesRange, jobRange, itemRange})

            End Try

        End With

    End Sub

    ''' <summary>
    ''' Removes every name containing one of the three bases, then numbers the kept segments from 1
    ''' with no gaps. Segments whose address is blank or evaluates to Nothing are skipped without
    ''' using an index. Fields with addresses "$C:$C", "" and "$D:$D" become indices 01 and 02.
    ''' </summary>
    Private Sub SaveCustomSegmentNames(fieldDefinitions As IEnumerable(Of IBudgetUploadFieldDefinition))
        Dim dispose As New List(Of IRange)

        Try

            ' `CStr` is needed because these fields are typed Object and the argument is built as
            ' a String array.
            DeleteNames({CStr(_customSegmentName), CStr(_customSegmentDetail), CStr(_customSegmentRange)})

            Dim index As Integer = 1
            For Each field In fieldDefinitions
                If Not String.IsNullOrWhiteSpace(field.Value) Then

                    Dim name = field.Name
                    Dim value = ConvertToRange(field.Value, name)
                    Dim detail = field.Detail

                    If value IsNot Nothing Then

                        ' The range is only needed while the name is added; it is collected here
                        ' and disposed in the `Finally` block.
                        dispose.Add(value)

                        _worksheet.Names.Add(GetIndexedCustomSegmentNameString(index), name, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        _worksheet.Names.Add(GetIndexedCustomSegmentRangeString(index), value, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' A blank detail leaves no Detail name for that index, so reading it back
                        ' leaves that definition's `Detail` unset.
                        If Not String.IsNullOrWhiteSpace(detail) Then
                            _worksheet.Names.Add(GetIndexedCustomSegmentDetailString(index), detail, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If

                        index += 1

                    End If
                End If
            Next
        Finally
            DisposeRanges(dispose)
        End Try
    End Sub

    Private Sub DisposeRanges(ranges As IEnumerable(Of IRange))
        For Each range In ranges
            If range IsNot Nothing Then range.Dispose()
        Next
    End Sub

    Private Function GetIndexedCustomSegmentNameString(index As Integer) As String
        ' The "00" format keeps one-digit indices at two characters; 3 gives
        ' "xdifCustomSegmentName03BudgetUpload", while 100 still gives three digits, which
        ' `GetCustomSegmentIndex` parses the same way.
        Return $"{_customSegmentName}{index.ToString("00")}{_budgetUploadSuffix}"
    End Function

    Private Function GetIndexedCustomSegmentRangeString(index As Integer) As String
        Return $"{_customSegmentRange}{index.ToString("00")}{_budgetUploadSuffix}"
    End Function

    Private Function GetIndexedCustomSegmentDetailString(index As Integer) As String
        Return $"{_customSegmentDetail}{index.ToString("00")}{_budgetUploadSuffix}"
    End Function

    ''' <summary>
    ''' Returns Object so callers cast it themselves; an invalid address produces the error message
    ''' without a field name.
    ''' </summary>
    Private Function ConvertToRange(address As String) As Object
        Return ConvertToRange(address, String.Empty)
    End Function

    ''' <summary>
    ''' A null or empty address gives Nothing without evaluating. Otherwise the text is evaluated
    ''' against the current `_worksheet`, so relative or unqualified addresses resolve on that
    ''' sheet, and any non-range result throws. A returned range must be disposed by the caller.
    ''' </summary>
    Private Function ConvertToRange(address As String, errorName As String) As IRange
        Dim range As IRange = Nothing

        If Not String.IsNullOrEmpty(address) Then
            Dim value = _worksheet.Evaluate(address)
            ThrowIfInvalidRange(value, errorName)

            range = CType(value, IRange)
        End If

        Return range
    End Function

    Private Sub ThrowIfInvalidRange(range As Object)
        ThrowIfInvalidRange(range, String.Empty)
    End Sub

    ''' <summary>
    ''' Nothing passes without error, so a Nothing evaluation result becomes a Nothing range. The
    ''' message includes the field name when there is one: "Budget Category" gives "Invalid Budget
    ''' Category Range.", and an empty name gives "Invalid Range.".
    ''' </summary>
    Private Sub ThrowIfInvalidRange(range As Object, name As String)
        If range Is Nothing Then Return
        If Not TypeOf (range) Is IRange Then
            If name <> String.Empty Then name &= " "
            Throw New InvalidOperationException($"Invalid {name}Range.")
        End If
    End Sub

End Class
