Imports Fenmetia.Insight

Public Class BudgetUploadUserControl
    Inherits ExtendedUserControl
    Implements IBudgetUploadView

    Private _viewModel As IBudgetUploadViewModel

    Public Event Close(obj As Object, e As EventArgs) Implements IBudgetUploadView.Close
    Public Event Upload(obj As Object, e As EventArgs) Implements IBudgetUploadView.Upload


    Public ReadOnly Property ViewModel As IBudgetUploadViewModel Implements IBudgetUploadView.ViewModel
        Get
            Return _viewModel
        End Get
    End Property

    Public Sub ClosingView() Implements IBudgetUploadView.ClosingView
    End Sub

    ''' <summary>
    ''' Initialise
    ''' </summary>
    ''' <param name="viewModel"></param>
    Public Sub InitialiseView(viewModel As IBudgetUploadViewModel) Implements IBudgetUploadView.InitialiseView
        _viewModel = viewModel

        '' Data bind the appropriate properties

        ' Enable / Disable the Upload button based on the uploading flag in the view model
        DataBindControl(ButtonUpload, "Enabled", _viewModel, NameOf(_viewModel.Uploading), True)

        ' Data bind the checkbox column selected field on the grid to the rows in the Sheets collection
        SheetsDataGridView.AutoGenerateColumns = False
        ' Only the designer columns are shown because AutoGenerateColumns is turned off first, and
        ' they bind through their DataPropertyName values Selected and Name.
        SheetsDataGridView.DataBindings.Add("DataSource", _viewModel, "Sheets", False, DataSourceUpdateMode.OnPropertyChanged)

        ' Data bind the Exclude Hidden cells checkbox to the setting on the viewmodel
        DataBindControl(CheckBoxIgnoreHiddenCells, "Checked", _viewModel, NameOf(_viewModel.ExcludeHiddenCells), True)



    End Sub


    ''' <summary>
    ''' Disable any sheets which are invalid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SheetsDataGridView_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles SheetsDataGridView.DataBindingComplete

        ' For each of the rows, check the DataBoundItem and
        ' if not valid, disable the checkbox
        For Each row As DataGridViewRow In SheetsDataGridView.Rows
            Dim sheet As BudgetUploadSheet = row.DataBoundItem
            ' Rows with no bound sheet are skipped, and a read-only row stops the user from
            ' ticking an invalid sheet by hand.
            If sheet IsNot Nothing AndAlso (Not sheet.IsValid) Then
                row.ReadOnly = True
            End If
        Next

    End Sub


    Public Sub RefreshView() Implements IBudgetUploadView.RefreshView
    End Sub
    ''' <summary>
    ''' InitialiseView must run before Load, since this handler reads the view model straight away.
    ''' </summary>
    Private Sub BudgetUploadUserControl_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Data bind the appropriate elements in the column header cell
        Dim columnHeaderCheckbox As DataGridViewCheckBoxColumnHeaderCell = New DataGridViewCheckBoxColumnHeaderCell()
        ' An empty sheet list leaves the header unchecked, because All returns True for an empty
        ' collection and the Count check stops that.
        columnHeaderCheckbox.Value = _viewModel.Sheets.Count > 0 AndAlso _viewModel.Sheets.All(Function(sheet As BudgetUploadSheet) sheet.Selected)
        AddHandler columnHeaderCheckbox.CheckedChanged, AddressOf CheckBoxColumnHeaderCellCheckedChange
        ' Column 0 is the Selected checkbox column, because the designer adds it first, so its
        ' header becomes the select all / clear all box.
        SheetsDataGridView.Columns(0).HeaderCell = columnHeaderCheckbox

        ' Add enter and escape handler. Look for the Form that contains us
        Dim parentForm As Form = Me.FindForm
        ' FindForm returns Nothing when the control is not yet on a form, and then Enter and
        ' Escape are not wired to Upload and Close.
        If parentForm IsNot Nothing Then
            parentForm.AcceptButton = ButtonUpload
            parentForm.CancelButton = ButtonClose
        End If

        ' Finally show/hide the Hide Cells checkbox based on the setting from the model
        DataBindControl(CheckBoxIgnoreHiddenCells, "Visible", _viewModel, NameOf(_viewModel.ShowHiddenCellsCheckbox))

    End Sub

#Region "Close the form"

    Protected Overridable Sub OnClose(e As EventArgs)
        RaiseEvent Close(Me, e)
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        OnClose(EventArgs.Empty)
    End Sub
#End Region

#Region "Upload"
    Protected Overridable Sub OnUpload(e As EventArgs)
        RaiseEvent Upload(Me, e)
    End Sub
    Private Sub ButtonUpload_Click(sender As Object, e As EventArgs) Handles ButtonUpload.Click
        OnUpload(EventArgs.Empty)
    End Sub


#End Region


    Private Sub ButtonSelectAll_Click(sender As Object, e As EventArgs)
        DataGridView_SelectRows(SheetsDataGridView, True)
    End Sub

    Private Sub ButtonClearAll_Click(sender As Object, e As EventArgs)
        DataGridView_SelectRows(SheetsDataGridView, False)
    End Sub

    Private Sub DataGridView_SelectRows(dataGridView As DataGridView, selectAll As Boolean)

        For Each row As DataGridViewRow In dataGridView.Rows
            Dim sheet As BudgetUploadSheet = row.DataBoundItem
            Dim cell As DataGridViewCell = row.Cells("Selected")
            If TypeOf cell Is DataGridViewCheckBoxCell Then
                Dim checkBoxCell As DataGridViewCheckBoxCell = cell
                ' If valid and select all then set value to true ... if you uncheck "Select All" then uncheck all rows
                If selectAll AndAlso sheet IsNot Nothing AndAlso sheet.IsValid Then
                    checkBoxCell.Value = True
                Else
                    checkBoxCell.Value = False
                End If

            End If
        Next


    End Sub

    Private Sub CheckBoxColumnHeaderCellCheckedChange(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Called when the check box for select all / clear all is selected or unselected
        ' Call the method which selects or de-selects all
        If e.ColumnIndex = 0 Then
            Dim columnHeaderCell As DataGridViewCheckBoxColumnHeaderCell = SheetsDataGridView.Columns(e.ColumnIndex).HeaderCell
            ' The header's new checked state decides whether every valid row is selected or every
            ' row is cleared.
            DataGridView_SelectRows(SheetsDataGridView, columnHeaderCell.Value)
            ' Refresh the datagridview display
            SheetsDataGridView.RefreshEdit()
        End If
    End Sub


End Class
