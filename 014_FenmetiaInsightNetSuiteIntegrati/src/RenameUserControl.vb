''' <summary>
''' The rename dialog's view: one text box bound to the view model's Name, OK and Cancel. OK and
''' Cancel close the hosting form with their dialog result.
''' </summary>
Public Class RenameUserControl
    Inherits ExtendedUserControl
    Implements IDataView(Of IRenameViewModel)

    Private ReadOnly NameLabel As New Label With {.Text = "Name:", .AutoSize = True, .Location = New Point(8, 12)}
    Private ReadOnly NameTextBox As New TextBox With {.Location = New Point(60, 9), .Width = 220}
    ''' <summary>
    ''' A button's DialogResult closes a modal host form with that result when the button is
    ''' clicked, so neither button needs a Click handler here.
    ''' </summary>
    Private ReadOnly OkButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(124, 40), .Width = 75}
    Private ReadOnly CancelDialogButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(205, 40), .Width = 75}

    Private _viewModel As IRenameViewModel

    Public Sub New()
        Controls.AddRange({NameLabel, NameTextBox, OkButton, CancelDialogButton})
        Size = New Size(290, 72)
    End Sub

    Public Sub InitialiseView(viewModel As IRenameViewModel) Implements IDataView(Of IRenameViewModel).InitialiseView
        _viewModel = viewModel
        ' Clearing first lets InitialiseView run again with another view model without adding a
        ' second binding to Text.
        NameTextBox.DataBindings.Clear()
        ' OnPropertyChanged pushes each keystroke into Name at once, and Name's PropertyChanged
        ' pulls changes made elsewhere back into the box; formatting is off, so the text is copied
        ' as it is.
        NameTextBox.DataBindings.Add("Text", viewModel, NameOf(viewModel.Name), False, DataSourceUpdateMode.OnPropertyChanged)
        Dim form = FindForm()
        If form IsNot Nothing Then
            form.AcceptButton = OkButton
            form.CancelButton = CancelDialogButton
        End If
    End Sub

    Public Sub RefreshView() Implements IDataView(Of IRenameViewModel).RefreshView
        ' Pulls the view model's current Name back into the box through the binding that
        ' InitialiseView made, so InitialiseView is expected to have run first.
        NameTextBox.DataBindings(0)?.ReadValue()
    End Sub

    Public Sub ClosingView() Implements IDataView(Of IRenameViewModel).ClosingView
        ' Removing the binding detaches the box from the view model, so a closed view no longer
        ' follows Name.
        NameTextBox.DataBindings.Clear()
    End Sub

End Class
