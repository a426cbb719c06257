''' <summary>
''' The table picker's view: the sheet's tables (or pivot tables) in a list, the mapping's name,
''' OK and Cancel. Choosing a table raises SelectedTableChanged; Cancel raises Close. OK and Cancel
''' close the hosting form with their dialog result.
''' </summary>
Public Class TablePickerUserControl
    Inherits ExtendedUserControl
    Implements ITablePickerView

    Private ReadOnly TableLabel As New Label With {.Text = "Table:", .AutoSize = True, .Location = New Point(8, 12)}
    ''' <summary>
    ''' DropDownList lets the user choose only among the tables that InitialiseView lists, not type
    ''' a name.
    ''' </summary>
    Private ReadOnly TableComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(60, 9), .Width = 220}
    Private ReadOnly NameLabel As New Label With {.Text = "Name:", .AutoSize = True, .Location = New Point(8, 42)}
    Private ReadOnly NameTextBox As New TextBox With {.Location = New Point(60, 39), .Width = 220}
    Private ReadOnly OkButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(124, 70), .Width = 75}
    Private ReadOnly CancelDialogButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(205, 70), .Width = 75}

    Public Event SelectedTableChanged(sender As Object, e As TableChangedEventArgs) Implements ITablePickerView.SelectedTableChanged
    Public Event Close(sender As Object, e As CloseEventArgs) Implements ITablePickerView.Close

    Public Sub New()
        Controls.AddRange({TableLabel, TableComboBox, NameLabel, NameTextBox, OkButton, CancelDialogButton})
        Size = New Size(290, 102)
        ' Fires on every selection change, including the preselection in InitialiseView; the name
        ' is the selected item's text, or Nothing when no item is selected.
        AddHandler TableComboBox.SelectedIndexChanged, Sub(s, e) RaiseEvent SelectedTableChanged(Me, New TableChangedEventArgs With {.TableName = CStr(TableComboBox.SelectedItem)})
        ' Only Cancel raises Close, passing False; OK closes the host form through its
        ' DialogResult alone and raises no event.
        AddHandler CancelDialogButton.Click, Sub(s, e) RaiseEvent Close(Me, New CloseEventArgs(False))
    End Sub

    Public Sub InitialiseView(viewModel As TablePickerViewModel) Implements ITablePickerView.InitialiseView
        TableComboBox.Items.Clear()
        TableComboBox.Items.AddRange(viewModel.TableCollection.Cast(Of Object).ToArray())
        ' Preselects the view model's table, which raises SelectedTableChanged for it when that
        ' table is in the list.
        TableComboBox.SelectedItem = viewModel.SelectedTable
        NameTextBox.DataBindings.Clear()
        ' Same binding as the rename view: each keystroke goes straight into the view model's
        ' Name, and changes to Name come back to the box.
        NameTextBox.DataBindings.Add("Text", viewModel, NameOf(viewModel.Name), False, DataSourceUpdateMode.OnPropertyChanged)
        Dim form = FindForm()
        If form IsNot Nothing Then
            form.AcceptButton = OkButton
            form.CancelButton = CancelDialogButton
        End If
    End Sub

    ''' <summary>
    ''' Left empty: the name box follows the view model through its binding, and the table list is
    ''' filled only in InitialiseView.
    ''' </summary>
    Public Sub RefreshView() Implements ITablePickerView.RefreshView
    End Sub

    Public Sub ClosingView() Implements ITablePickerView.ClosingView
        ' Removing the binding stops the closed view from writing to or following the view model's
        ' Name.
        NameTextBox.DataBindings.Clear()
    End Sub

End Class
