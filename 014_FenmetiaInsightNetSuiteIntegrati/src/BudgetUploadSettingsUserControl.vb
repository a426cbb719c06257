Imports System.ComponentModel

''' <summary>
''' The "Budget Upload Ranges" view: one row per budget segment (the standard ones, then the
''' custom segments) with the address of its range, a button that lets the user pick the range on
''' the sheet and the detail that says whether the range holds the column or the row headers.
''' Accounts are read by name or by code. The view writes what the user types straight onto the
''' view model and reports range picks, highlights, clearing and closing to the controller.
''' </summary>
Public Class BudgetUploadSettingsUserControl
    Inherits ExtendedUserControl
    Implements IBudgetUploadSheetSettingsView

    ''' <summary>One segment's row: its text box and detail list, read and written through the view model.</summary>
    Private NotInheritable Class FieldRow
        Public Caption As String
        Public GetAddress As Func(Of String)
        Public SetAddress As Action(Of String)
        Public GetDetail As Func(Of String)
        Public SetDetail As Action(Of String)
        Public AddressTextBox As TextBox
        Public DetailComboBox As ComboBox
    End Class

    Private Const RowHeight As Integer = 27

    Private _viewModel As IBudgetUploadSheetSettingsViewModel
    Private ReadOnly _rows As New List(Of FieldRow)
    Private _activeRow As FieldRow
    Private _refreshing As Boolean

    Private ReadOnly FieldsPanel As New TableLayoutPanel With {.ColumnCount = 4, .AutoSize = True, .Location = New Point(6, 6)}
    Private ReadOnly AccountCodeRadioButton As New RadioButton With {.Text = "Account Code", .AutoSize = True}
    Private ReadOnly AccountNameRadioButton As New RadioButton With {.Text = "Account Name", .AutoSize = True}
    Private ReadOnly ButtonClear As New Button With {.Name = "ButtonClear", .Text = "Clea&r", .Width = 75}
    Private ReadOnly ButtonSave As New Button With {.Name = "ButtonSave", .Text = "&Save", .Width = 75}
    Private ReadOnly ButtonClose As New Button With {.Name = "ButtonClose", .Text = "&Close", .Width = 75}

    Public Event AddressChanged(sender As Object, e As AddressEventArgs) Implements IBudgetUploadSheetSettingsView.AddressChanged
    Public Event Clear(sender As Object, e As EventArgs) Implements IBudgetUploadSheetSettingsView.Clear
    Public Event HighlightAddress(sender As Object, e As AddressEventArgs) Implements IBudgetUploadSheetSettingsView.HighlightAddress
    Public Event ChangeAddress(sender As Object, e As AddressEventArgs) Implements IBudgetUploadSheetSettingsView.ChangeAddress
    Public Event Close(sender As Object, e As EventArgs) Implements IBudgetUploadSheetSettingsView.Close
    Public Event SaveAndClose(sender As Object, e As EventArgs) Implements IBudgetUploadSheetSettingsView.SaveAndClose

    Public Sub New()
        Controls.Add(FieldsPanel)
        Controls.AddRange({ButtonClear, ButtonSave, ButtonClose})
        AddHandler ButtonClear.Click, AddressOf ButtonClear_Click
        AddHandler ButtonSave.Click, Sub(s, e) RaiseEvent SaveAndClose(Me, EventArgs.Empty)
        AddHandler ButtonClose.Click, Sub(s, e) RaiseEvent Close(Me, EventArgs.Empty)
        AddHandler AccountCodeRadioButton.CheckedChanged, AddressOf AccountRadioButton_CheckedChanged
    End Sub

    Public ReadOnly Property ViewModel As IBudgetUploadSheetSettingsViewModel
        Get
            Return _viewModel
        End Get
    End Property

    Public Sub InitialiseView(viewModel As IBudgetUploadSheetSettingsViewModel) Implements IBudgetUploadSheetSettingsView.InitialiseView
        _viewModel = viewModel
        BuildRows()
        AddHandler viewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        AddHandler viewModel.SelectionChange, AddressOf ViewModel_SelectionChange
        RefreshView()
        Dim form = FindForm()
        If form IsNot Nothing Then
            form.AcceptButton = ButtonSave
            form.CancelButton = ButtonClose
        End If
    End Sub

    Public Sub RefreshView() Implements IBudgetUploadSheetSettingsView.RefreshView
        If _viewModel Is Nothing Then Return
        _refreshing = True
        Try
            For Each row In _rows
                Dim address = If(row.GetAddress(), "")
                If row.AddressTextBox.Text <> address Then row.AddressTextBox.Text = address
                row.DetailComboBox.SelectedItem = If(row.GetDetail(), "")
            Next
            AccountCodeRadioButton.Checked = _viewModel.IsAccountCode
            AccountNameRadioButton.Checked = Not _viewModel.IsAccountCode
        Finally
            _refreshing = False
        End Try
    End Sub

    Public Sub ClosingView() Implements IBudgetUploadSheetSettingsView.ClosingView
        If _viewModel Is Nothing Then Return
        RemoveHandler _viewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        RemoveHandler _viewModel.SelectionChange, AddressOf ViewModel_SelectionChange
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ClosingView()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub BuildRows()
        Dim vm = _viewModel
        FieldsPanel.SuspendLayout()
        FieldsPanel.Controls.Clear()
        _rows.Clear()
        AddRow("Accounts", Function() vm.Accounts, Sub(v) vm.Accounts = v, Function() vm.AccountDetail, Sub(v) vm.AccountDetail = v)
        Dim accountKind As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0)}
        accountKind.Controls.AddRange({AccountCodeRadioButton, AccountNameRadioButton})
        FieldsPanel.Controls.Add(New Label, 0, FieldsPanel.RowCount)
        FieldsPanel.Controls.Add(accountKind, 1, FieldsPanel.RowCount)
        FieldsPanel.RowCount += 1
        AddRow("Budget Category", Function() vm.BudgetCategory, Sub(v) vm.BudgetCategory = v, Function() vm.CategoryDetail, Sub(v) vm.CategoryDetail = v)
        AddRow("Classes", Function() vm.Classes, Sub(v) vm.Classes = v, Function() vm.ClassDetail, Sub(v) vm.ClassDetail = v)
        AddRow("Customers", Function() vm.Customers, Sub(v) vm.Customers = v, Function() vm.CustomerDetail, Sub(v) vm.CustomerDetail = v)
        AddRow("Departments", Function() vm.Departments, Sub(v) vm.Departments = v, Function() vm.DepartmentDetail, Sub(v) vm.DepartmentDetail = v)
        AddRow("Locations", Function() vm.Locations, Sub(v) vm.Locations = v, Function() vm.LocationDetail, Sub(v) vm.LocationDetail = v)
        AddRow("Periods", Function() vm.Periods, Sub(v) vm.Periods = v, Function() vm.PeriodDetail, Sub(v) vm.PeriodDetail = v)
        ' Subsidiaries exist only in a OneWorld account.
        If vm.IsOneWorld Then
            AddRow("Subsidiaries", Function() vm.Subsidiaries, Sub(v) vm.Subsidiaries = v, Function() vm.SubsidiaryDetail, Sub(v) vm.SubsidiaryDetail = v)
        End If
        AddRow("Projects", Function() vm.Jobs, Sub(v) vm.Jobs = v, Function() vm.JobDetail, Sub(v) vm.JobDetail = v)
        AddRow("Items", Function() vm.Items, Sub(v) vm.Items = v, Function() vm.ItemDetail, Sub(v) vm.ItemDetail = v)
        For Each segment In vm.CustomSegments
            Dim field = segment
            AddRow(field.Name, Function() field.Value, Sub(v) field.Value = v, Function() field.Detail, Sub(v) field.Detail = v)
        Next
        FieldsPanel.ResumeLayout()
        Dim buttonsTop = FieldsPanel.Top + FieldsPanel.RowCount * RowHeight + 8
        ButtonClose.Location = New Point(FieldsPanel.Left + 440 - ButtonClose.Width, buttonsTop)
        ButtonSave.Location = New Point(ButtonClose.Left - ButtonSave.Width - 6, buttonsTop)
        ButtonClear.Location = New Point(FieldsPanel.Left + 3, buttonsTop)
        ' The host form takes the size the rows need (the view fills the form).
        Dim needed As New Size(FieldsPanel.Left + 452, buttonsTop + ButtonClose.Height + 8)
        Size = needed
        OnResizeHost(New SizeEventArgs(needed))
    End Sub

    Private Sub AddRow(caption As String, getAddress As Func(Of String), setAddress As Action(Of String), getDetail As Func(Of String), setDetail As Action(Of String))
        Dim row As New FieldRow With {.Caption = caption, .GetAddress = getAddress, .SetAddress = setAddress, .GetDetail = getDetail, .SetDetail = setDetail,
                                      .AddressTextBox = New TextBox With {.Name = caption.Replace(" ", "") & "TextBox", .Width = 200},
                                      .DetailComboBox = New ComboBox With {.Name = caption.Replace(" ", "") & "ComboBox", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}}
        row.DetailComboBox.Items.AddRange(_viewModel.DetailList.Cast(Of Object).ToArray())
        Dim pickButton As New Button With {.Text = "...", .Width = 28, .Height = row.AddressTextBox.Height}
        Dim index = FieldsPanel.RowCount
        FieldsPanel.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, index)
        FieldsPanel.Controls.Add(row.AddressTextBox, 1, index)
        FieldsPanel.Controls.Add(pickButton, 2, index)
        FieldsPanel.Controls.Add(row.DetailComboBox, 3, index)
        FieldsPanel.RowCount += 1

        AddHandler row.AddressTextBox.Enter, Sub(s, e)
                                                 _activeRow = row
                                                 RaiseEvent HighlightAddress(Me, New AddressEventArgs(row.AddressTextBox.Text))
                                             End Sub
        AddHandler row.AddressTextBox.TextChanged, Sub(s, e) WriteModel(Sub() row.SetAddress(row.AddressTextBox.Text))
        AddHandler row.AddressTextBox.Validated, Sub(s, e) OnAddressChanged(row)
        AddHandler row.DetailComboBox.SelectedIndexChanged, Sub(s, e) WriteModel(Sub() row.SetDetail(CStr(row.DetailComboBox.SelectedItem)))
        AddHandler pickButton.Click, Sub(s, e) PickAddress(row)
        AddHandler row.DetailComboBox.Enter, Sub(s, e) _activeRow = Nothing
        _rows.Add(row)
    End Sub

    ''' <summary>
    ''' Lets the controller pick the range on the sheet (its range box); the picked address goes into
    ''' the row and the detail follows the range's shape.
    ''' </summary>
    Private Sub PickAddress(row As FieldRow)
        _activeRow = row
        Dim args As New AddressEventArgs(row.AddressTextBox.Text, CStr(row.DetailComboBox.SelectedItem))
        RaiseEvent ChangeAddress(Me, args)
        If args.Address <> row.AddressTextBox.Text Then
            row.AddressTextBox.Text = args.Address
            OnAddressChanged(row)
        End If
    End Sub

    ''' <summary>
    ''' Reports a row's new address with its detail; a detail the controller derives from the range
    ''' (column or row headers) is taken over.
    ''' </summary>
    Private Sub OnAddressChanged(row As FieldRow)
        Dim args As New AddressEventArgs(row.AddressTextBox.Text, If(CStr(row.DetailComboBox.SelectedItem), ""))
        RaiseEvent AddressChanged(Me, args)
        If args.Detail IsNot Nothing AndAlso Not args.Detail.Equals(row.DetailComboBox.SelectedItem) Then
            row.DetailComboBox.SelectedItem = args.Detail
        End If
    End Sub

    ''' <summary>
    ''' A selection made on the sheet after a row's address was entered (the form then has lost the
    ''' focus to Excel) becomes that row's address.
    ''' </summary>
    Private Sub ViewModel_SelectionChange(sender As Object, e As SelectionChangeEventArgs)
        If _activeRow Is Nothing Then Return
        _activeRow.AddressTextBox.Text = e.Address
        OnAddressChanged(_activeRow)
    End Sub

    Private Sub ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If Not _refreshing Then RefreshView()
    End Sub

    Private Sub AccountRadioButton_CheckedChanged(sender As Object, e As EventArgs)
        If _viewModel IsNot Nothing Then WriteModel(Sub() _viewModel.IsAccountCode = AccountCodeRadioButton.Checked)
    End Sub

    ''' <summary>
    ''' Writes what the user entered onto the view model; the change it raises is not shown back.
    ''' </summary>
    Private Sub WriteModel(write As Action)
        If _refreshing Then Return
        _refreshing = True
        Try
            write()
        Finally
            _refreshing = False
        End Try
    End Sub

    Private Sub ButtonClear_Click(sender As Object, e As EventArgs)
        RaiseEvent Clear(Me, EventArgs.Empty)
        ' The custom segments are cleared on their definitions, which raise no change.
        RefreshView()
    End Sub

End Class
