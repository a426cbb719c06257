' Runs a settings form in which the user assigns worksheet ranges to budget upload fields. It
' keeps a view model between that form and the workbook names that store the settings. ShowForm
' must be called first: it builds the view model from the active sheet's saved names plus the
' custom segments held by CustomSegmentManager, opens the form, and subscribes to the view's
' events. Those events call back into handlers that evaluate addresses, select ranges, prompt for
' a new range, clear fields, or validate and save. Closing the form disposes the view model and
' detaches each handler that ShowForm attached.
Imports System.ComponentModel.DataAnnotations
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.AC
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Windows

Public NotInheritable Class BudgetUploadSettingsController
    Implements IDisposable

#Region "Fields"
    ''' <summary>
    ''' Host application, used to evaluate address strings and to read the active sheet and the
    ''' window's selected sheets.
    ''' </summary>
    Private _application As IApplication

    ''' <summary>
    ''' Created in LoadViewModel. Its concrete type, strict or not, decides whether SaveData also
    ''' checks header positions.
    ''' </summary>
    Private _budgetImportViewModel As BudgetUploadSettingsViewModel

    ''' <summary>
    ''' Constructed with the sheet that is active when the controller is created, and reads and
    ''' writes the stored settings names.
    ''' </summary>
    Private _budgetImportNameManager As BudgetImportNameManager

    Private _budgetImportView As IBudgetUploadSheetSettingsView

    ''' <summary>
    ''' Form hosting the settings user control; its first child control is used as the view.
    ''' </summary>
    Private _uploadSettingsform As InsightForm(Of BudgetUploadSettingsUserControl)

#End Region

    Public Sub New(application As IApplication)
        _application = application
        _budgetImportNameManager = New BudgetImportNameManager(_application, _application.ActiveSheet)
    End Sub

    ''' <summary>
    ''' The view model has to exist before the title is chosen from IsMultiSelect and before
    ''' InitialiseView receives it, so LoadViewModel runs first.
    ''' </summary>
    Public Sub ShowForm()
        LoadViewModel()
        Dim strTaskPaneTitle As String = If(_budgetImportViewModel.IsMultiSelect, My.Resources.Messages.Budget_Upload_Ranges_MultiSheet, My.Resources.Messages.Budget_Upload_Ranges)
        _uploadSettingsform = InsightFormFactory.GetFixedInsightForm(Of BudgetUploadSettingsUserControl)(strTaskPaneTitle)
        _budgetImportView = TryCast(_uploadSettingsform.Controls(0), IBudgetUploadSheetSettingsView)
        With _budgetImportView
            AddHandler .Clear, AddressOf ClearData
            AddHandler .Close, AddressOf Close
            AddHandler .SaveAndClose, AddressOf SaveAndClose
            AddHandler .ChangeAddress, AddressOf ChangeAddress
            AddHandler .HighlightAddress, AddressOf HighlightAddress
            AddHandler .AddressChanged, AddressOf AddressChanged
            .InitialiseView(_budgetImportViewModel)
        End With
        AddHandler _uploadSettingsform.FormClosing, AddressOf UploadSettings_FormClosing
        Control_Drawing.SuspendDrawing(_uploadSettingsform)
        Control_Drawing.ResumeDrawing(_uploadSettingsform)
        _uploadSettingsform.Show()
    End Sub

    Public Sub ShowTaskPane()
    End Sub

    Protected Sub TaskPaneVisibleStateChange(customTaskPanelInst As CustomTaskPane)
        Dim varResult As Boolean = customTaskPanelInst.Visible
    End Sub


    ''' <summary>
    ''' Disposes the view model and removes the same handlers that ShowForm added, so the view
    ''' cannot call back into this controller once the form has closed.
    ''' </summary>
    Private Sub UploadSettings_FormClosing(sender As Object, e As FormClosingEventArgs)
        _budgetImportViewModel.Dispose()
        With _budgetImportView
            RemoveHandler .Clear, AddressOf ClearData
            RemoveHandler .Close, AddressOf Close
            RemoveHandler .SaveAndClose, AddressOf SaveAndClose
            RemoveHandler .ChangeAddress, AddressOf ChangeAddress
            RemoveHandler .HighlightAddress, AddressOf HighlightAddress
            RemoveHandler .AddressChanged, AddressOf AddressChanged
        End With
        RemoveHandler _uploadSettingsform.FormClosing, AddressOf UploadSettings_FormClosing
    End Sub

    ''' <summary>
    ''' Infers a header orientation for e.Detail only when the address is non-blank and no detail is
    ''' set yet. A non-blank address that already has a detail is left unchanged.
    ''' </summary>
    Private Sub AddressChanged(ByVal sender As Object, ByVal e As AddressEventArgs)
        Dim strFieldValue As String = e.Address
        Dim strFieldDetail As String = e.Detail
        If Not String.IsNullOrWhiteSpace(strFieldValue) AndAlso String.IsNullOrWhiteSpace(strFieldDetail) Then
            Dim objResult As Object = _application.Evaluate(strFieldValue)
            If TypeOf objResult Is IRange Then
                Dim objRange As IRange = CType(objResult, IRange)
                ' A multi-area range is replaced by its Contiguous range before the cells are
                ' counted.
                If objRange.Areas.Count > 1 Then
                    objRange = objRange.Contiguous
                End If
                Dim intCellCount As Integer = objRange.Cells.Count
                ' A single cell gets no orientation. Otherwise, for example, a range whose
                ' Rows(0).Count is 1 and Columns(0).Count is 5 becomes "Column Headers", and the
                ' reverse becomes "Row Headers".
                If intCellCount = 1 Then
                    e.Detail = ""
                    Exit Sub
                ElseIf objRange.Rows(0).Count = 1 And objRange.Columns(0).Count > 1 Then
                    e.Detail = "Column Headers"
                    Exit Sub
                ElseIf objRange.Rows(0).Count > 1 And objRange.Columns(0).Count = 1 Then
                    e.Detail = "Row Headers"
                    Exit Sub
                Else
                    e.Detail = ""
                    Exit Sub
                End If
            Else
                ' Evaluate returned something other than a range, so the detail is cleared.
                e.Detail = ""
                Exit Sub
            End If
        ElseIf String.IsNullOrWhiteSpace(strFieldValue) Then
            e.Detail = ""
        End If
    End Sub

    ''' <summary>
    ''' Selects the range named by the address so the user can see it on the sheet. COM errors from
    ''' Evaluate or Select are caught and ignored, so a bad address just selects nothing.
    ''' </summary>
    Private Sub HighlightAddress(ByVal sender As Object, ByVal e As AddressEventArgs)
        Try

            Dim strFieldValue As String = e.Address
            If Not String.IsNullOrWhiteSpace(strFieldValue) Then
                Dim objResult As Object = _application.Evaluate(strFieldValue)
                If TypeOf objResult Is IRange Then
                    CType(objResult, IRange).Select()
                End If
            End If
        Catch ex As System.Runtime.InteropServices.COMException

        End Try
    End Sub

    ''' <summary>
    ''' Hides the form through its opacity while the range input box is open, then shows and
    ''' refocuses it. If the box returns Nothing, e.Address keeps its old value.
    ''' </summary>
    Private Sub ChangeAddress(ByVal sender As Object, ByVal e As AddressEventArgs)
        With _uploadSettingsform
            .Opacity = 0
            Dim objRange As IRange = RangeInputBox.RangeInputBox(_application, My.Resources.Messages.Select_A_Range, e.Address, True, "Select_Range_Current_Sheet")
            ' The arguments ask for absolute row and column references in A1 style.
            If objRange IsNot Nothing Then e.Address = objRange.Address(True, True, xlReferenceStyle.xlA1, False)
            .Opacity = 100
            .Focus()
        End With
    End Sub

    Private Sub LoadViewModel()
        ' When more than one sheet is selected, the plain view model is used. When one sheet is
        ' selected, the strict subclass is used, and its type later turns on the header position
        ' checks in SaveData.
        If (_application.ActiveWindow.SelectedSheets.Count > 1) Then
            _budgetImportViewModel = New BudgetUploadSettingsViewModel(_application)
        Else
            _budgetImportViewModel = New BudgetUploadSettingsViewModelStrict(_application)
        End If
        ' Load fills the view model from the active sheet first, so the merge that follows keeps
        ' any saved custom segment values.
        _budgetImportNameManager.Load(_application.ActiveSheet, _budgetImportViewModel)
        MergeSuiteTalkCustomSegmentsWithViewModel(_budgetImportViewModel)
    End Sub

    ''' <summary>
    ''' Builds a new list from the view model's segments and appends a definition, with only Name
    ''' set, for each managed segment whose name is not already present. For example, existing
    ''' "Region" and managed "Region" and "Channel" give Region unchanged plus a new Channel.
    ''' </summary>
    Public Shared Sub MergeSuiteTalkCustomSegmentsWithViewModel(viewModel As IBudgetUploadSheetSettingsViewModel)
        Dim customSegmentDefinitions As New List(Of IBudgetUploadFieldDefinition)(viewModel.CustomSegments)
        For Each customSegment As CustomSegmentInfo In CustomSegmentManager.CustomSegments
            Dim fieldDefinition As BudgetUploadFieldDefinition = New BudgetUploadFieldDefinition() With {.Name = customSegment.Name}
            If Not (customSegmentDefinitions.Where(Function(a) a.Name = fieldDefinition.Name)).Any Then
                customSegmentDefinitions.Add(fieldDefinition)
            End If
        Next
        viewModel.CustomSegments = customSegmentDefinitions
    End Sub

    ''' <summary>
    ''' Blanks every range and detail, sets IsAccountCode back to True, and clears Value and Detail
    ''' on each custom segment. Nothing is written to the workbook until the user saves.
    ''' </summary>
    Private Sub ClearData(ByVal sender As Object, ByVal e As EventArgs)
        With _budgetImportViewModel
            .Accounts = ""
            .BudgetCategory = ""
            .Classes = ""
            .Customers = ""
            .Periods = ""
            .Subsidiaries = ""
            .Locations = ""
            .IsAccountCode = True
            .Departments = ""
            .Jobs = ""
            .Items = ""
            .AccountDetail = ""
            .DepartmentDetail = ""
            .CategoryDetail = ""
            .ClassDetail = ""
            .CustomerDetail = ""
            .DepartmentDetail = ""
            .LocationDetail = ""
            .PeriodDetail = ""
            .SubsidiaryDetail = ""
            .JobDetail = ""
            .ItemDetail = ""
            For Each ud As IBudgetUploadFieldDefinition In .CustomSegments
                ud.Value = ""
                ud.Detail = ""
            Next
        End With
    End Sub

    Private Sub Close(ByVal sender As Object, ByVal e As EventArgs)
        CloseForm()
    End Sub

    ''' <summary>
    ''' The IsDisposed check lets a close request arrive after the form is already gone without
    ''' calling Close on a disposed form.
    ''' </summary>
    Private Sub CloseForm()
        If Not _uploadSettingsform.IsDisposed Then _uploadSettingsform.Close()
    End Sub

    ''' <summary>
    ''' When SaveData returns False the form stays open, so the user can correct the error that was
    ''' shown.
    ''' </summary>
    Private Sub SaveAndClose(ByVal sender As Object, ByVal e As EventArgs)
        If SaveData() Then CloseForm()
    End Sub

    ''' <summary>
    ''' An empty view model deletes the stored names instead of saving. Any validation exception is
    ''' raised before SaveBudgetUploadSheetSettings, so nothing is written, the message is shown,
    ''' and False is returned.
    ''' </summary>
    Private Function SaveData() As Boolean
        Dim varResult As Boolean = True
        Try
            If Not _budgetImportViewModel.IsEmpty Then
                ValidateViewModel()
                ' The header position check applies only to the strict model, which is created for
                ' a single selected sheet.
                If TypeOf _budgetImportViewModel Is BudgetUploadSettingsViewModelStrict Then
                    ValidateRowHeaderColumnHeaderRanges()
                End If
                _budgetImportNameManager.SaveBudgetUploadSheetSettings(_budgetImportViewModel)
            Else
                _budgetImportNameManager.DeleteBudgetUploadSettingNames()
            End If
        Catch ex As Exception
            varResult = False
            XDIFMsgBox.ShowEx(ex)
        End Try
        Return varResult
    End Function

    Private Sub ValidateData()
        Try
            ValidateViewModel()
            ValidateRowHeaderColumnHeaderRanges()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates all annotated properties (the final True) and turns the first failure message into
    ''' an exception for the caller to display.
    ''' </summary>
    Private Sub ValidateViewModel()
        Dim validationContext As New ValidationContext(_budgetImportViewModel, Nothing)
        Dim errors As New List(Of ValidationResult)()
        If (Not Validator.TryValidateObject(_budgetImportViewModel, validationContext, errors, True)) Then
            Throw New Exception(errors(0).ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Finds the ranges whose detail is "Row Headers" and "Column Headers". For example, if
    ''' rowHeaders.Rows(1).Row is 1 and columnHeaders.Rows(1).Row is 1, the first check throws; 2
    ''' against 1 passes. Likewise the column headers' column must exceed the row headers' last
    ''' column.
    ''' </summary>
    Private Sub ValidateRowHeaderColumnHeaderRanges()
        Dim rowHeaders As IRange = GetHeaderRange("Row Headers")
        Dim columnHeaders As IRange = GetHeaderRange("Column Headers")
        Dim rowHeadersRow As Integer = rowHeaders.Rows(1).Row
        Dim columnHeadersRow As Integer = columnHeaders.Rows(1).Row
        If (rowHeadersRow <= columnHeadersRow) Then
            Throw New Exception("'Row Headers' must be defined below 'Column Headers'.")
        End If
        Dim rowHeadersColumn As Integer = rowHeaders.Columns(0).Last().Column
        Dim columnHeadersColumn As Integer = columnHeaders.Columns(1).Column
        If (columnHeadersColumn <= rowHeadersColumn) Then
            Throw New Exception("'Row Headers' must be defined to the left of 'Column Headers' .")
        End If
    End Sub

    ''' <summary>
    ''' Select Case takes the first standard detail property equal to headerType and evaluates that
    ''' field's address. Assigning a non-range result to IRange throws InvalidCastException, which
    ''' is rethrown with a field-specific message such as "Account Range is Invalid. Please select a
    ''' valid range." If no field matches, the result is Nothing.
    ''' </summary>
    Private Function GetHeaderRange(headerType As String) As IRange
        Dim errorMessage As String = "Range is Invalid. Please select a valid range."
        Dim result As IRange = Nothing
        Try
            Select Case headerType
                Case _budgetImportViewModel.AccountDetail
                    errorMessage = "Account " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Accounts)
                    Exit Select
                Case _budgetImportViewModel.CategoryDetail
                    errorMessage = "Budget Category " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.BudgetCategory)
                    Exit Select
                Case _budgetImportViewModel.ClassDetail
                    errorMessage = "Class " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Classes)
                    Exit Select
                Case _budgetImportViewModel.CustomerDetail
                    errorMessage = "Customer " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Customers)
                    Exit Select
                Case _budgetImportViewModel.DepartmentDetail
                    errorMessage = "Department " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Departments)
                    Exit Select
                Case _budgetImportViewModel.ItemDetail
                    errorMessage = "Item " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Items)
                    Exit Select
                Case _budgetImportViewModel.LocationDetail
                    errorMessage = "Location " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Locations)
                    Exit Select
                Case _budgetImportViewModel.PeriodDetail
                    errorMessage = "Period " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Periods)
                    Exit Select
                Case _budgetImportViewModel.SubsidiaryDetail
                    errorMessage = "Subsidiary " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Subsidiaries)
                    Exit Select
                Case _budgetImportViewModel.JobDetail
                    errorMessage = "Job " & errorMessage
                    result = ExcelProviders.Application.Evaluate(_budgetImportViewModel.Jobs)
                    Exit Select
            End Select
            ' Custom segments are checked after the standard fields. The last segment whose Detail
            ' matches replaces any earlier result and prefixes its own name to the message.
            For Each budgetCustomSegment In _budgetImportViewModel.CustomSegments
                If headerType.Equals(budgetCustomSegment.Detail) Then
                    errorMessage = String.Concat(budgetCustomSegment.Name, " ", errorMessage)
                    result = ExcelProviders.Application.Evaluate(budgetCustomSegment.Value)
                End If
            Next

        Catch exInvalidCast As InvalidCastException
            Throw New InvalidCastException(errorMessage, exInvalidCast)
        End Try

        Return result
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose call, so the view model is disposed at most once through this
    ''' method.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' The view model is disposed only when called from Dispose(), not from a finalizer path.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                _budgetImportViewModel.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
