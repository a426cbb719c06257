' Shows the events of an IEventsViewModel in a grid, filtered by category through checkable menu
' items whose states are loaded from and saved to user settings. InitialiseView stores the model,
' binds the grid to a private binding list, restores the check states and runs the first filter.
' After that, each PropertyChanged from the model filters again, on the UI thread, and may scroll
' to the last row. Every filter pass ends by updating the message box and the details menu item
' from the current selection, and Close writes the check states back to settings.
Imports System.ComponentModel

Namespace Fenmetia.Insight
Public Class ExceptionsView
    Implements IDataView(Of IEventsViewModel)

    ''' <summary>
    ''' Raised only by the cancel button; the class handles it itself to save the filter settings.
    ''' </summary>
    Public Event Close(sender As Object, e As EventArgs)

    Protected Overridable Sub OnClose(e As EventArgs)
        RaiseEvent Close(Me, e)
    End Sub

#Region "IDataView Implementation"

    ''' <summary>
    ''' WithEvents makes assigning the model hook up _model_PropertyChanged.
    ''' </summary>
    Private WithEvents _model As IEventsViewModel

    Public ReadOnly Property ViewModel As IEventsViewModel
        Get
            Return _model
        End Get
    End Property

    ''' <summary>
    ''' Holds the events from ViewModel.Events whose category is checked; Contains checks on it
    ''' compare by Equals.
    ''' </summary>
    Private _bindingList As New BindingList(Of SmartViewEvent)

    Public Sub ClosingView() Implements IDataView(Of IEventsViewModel).ClosingView
        Throw New NotImplementedException
    End Sub

    Public Sub InitialiseView(viewModel As IEventsViewModel) Implements IDataView(Of IEventsViewModel).InitialiseView
        _model = viewModel

        ' Columns come from the designer; without this the grid would also add a column for each
        ' public property of SmartViewEvent.
        ExceptionsDataGridView.AutoGenerateColumns = False
        ExceptionsDataGridView.DataSource = _bindingList

        ShowErrorsToolStripMenuItem.Checked = My.Settings.EventLogShowError
        ShowQueryLogsToolStripMenuItem.Checked = My.Settings.EventLogShowQuery
        ShowConfigurationLogsToolStripMenuItem.Checked = My.Settings.EventLogShowConfiguration
        ShowSystemLogsToolStripMenuItem.Checked = My.Settings.EventLogShowSystem
        ShowVerboseLogsToolStripMenuItem.Checked = My.Settings.EventLogShowVerbose

        ' Must come after the check states are restored, because the filter reads them, and after
        ' _model is set, because it reads ViewModel.Events.
        FilterGridView()

        ' Set size of Parent Form based on contents of DataGridView
        If ParentForm IsNot Nothing Then
            ' Caps the width at half of the working area of the screen holding the parent form.
            Form_AutosizeWithDataGridView.AutosizeWithDataGridView(ParentForm, ExceptionsDataGridView, Screen.GetWorkingArea(ParentForm.Location).Width \ 2)
        End If
    End Sub

    Public Sub RefreshView() Implements IDataView(Of IEventsViewModel).RefreshView
        Throw New NotImplementedException()
    End Sub

#End Region

    Private Sub CancelButton_Click(sender As System.Object, e As System.EventArgs) Handles CancelButton.Click
        OnClose(New EventArgs)
    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ExceptionsDataGridView.CellDoubleClick
        ' Double-clicking a column header gives a RowIndex of -1.
        If e.RowIndex < 0 Then Return
        Dim ex = CType(ExceptionsDataGridView.Rows(e.RowIndex).DataBoundItem, SmartViewEvent).Exception
        If ex IsNot Nothing Then
            XDIFMsgBox.ShowOnThread = Threading.Thread.CurrentThread
            XDIFMsgBox.ShowEx(ex)
        End If
    End Sub

    Private Sub FilterButton_Click(sender As Object, e As System.EventArgs) Handles FilterButton.Click
        Dim c As Control = CType(sender, Control)
        ' Opens the menu just below the button, aligned with its left edge.
        FilterContextMenu.Show(c, 0, c.Height)
    End Sub

    ''' <summary>
    ''' Maps the checked items to category names, e.g. only Errors and Verbose checked gives
    ''' {"Error", "Verbose"}.
    ''' </summary>
    Public Sub FilterGridView()
        Dim confs As New List(Of String)

        If ShowErrorsToolStripMenuItem.Checked Then
            confs.Add("Error")
        End If

        If ShowQueryLogsToolStripMenuItem.Checked Then
            confs.Add("Query")
        End If

        If ShowConfigurationLogsToolStripMenuItem.Checked Then
            confs.Add("Configuration")
        End If

        If ShowSystemLogsToolStripMenuItem.Checked Then
            confs.Add("System")
        End If

        If ShowVerboseLogsToolStripMenuItem.Checked Then
            confs.Add("Verbose")
        End If

        FilterGridView(confs)
    End Sub

    ''' <summary>
    ''' Edits the list in place rather than rebinding. Rows that stay keep their position and
    ''' missing ones are appended, so if Error rows are shown and Query is then checked, the query
    ''' rows come after all error rows.
    ''' </summary>
    Public Sub FilterGridView(categories As ICollection(Of String))
        Try
            ' DON'T USE 'Where' func as sometimes the binding list ends up returning dodgy dataitems.
            ' Cause currently unknown, but this approach seems to work!
            If Not categories.Any Then
                _bindingList.Clear()
            End If

            ' Runs backwards so RemoveAt does not shift rows that are still to be checked.
            For Index = _bindingList.Count - 1 To 0 Step -1
                If Not categories.Contains(_bindingList(Index).Category) Then
                    _bindingList.RemoveAt(Index)
                End If
            Next

            If Not categories.Any Then
                Return
            End If

            For Each item In ViewModel.Events
                ' Contains is a linear scan, so each pass costs about events times shown rows.
                If categories.Contains(item.Category) AndAlso Not _bindingList.Contains(item) Then
                    _bindingList.Add(item)
                End If
            Next
        Finally
            ' In Finally so the message box and menu item follow the grid even if filtering
            ' throws.
            SetMessageTextAndButton()
        End Try
    End Sub

    Private Sub ShowErrorsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ShowErrorsToolStripMenuItem.Click, ShowQueryLogsToolStripMenuItem.Click, ShowConfigurationLogsToolStripMenuItem.Click, ShowSystemLogsToolStripMenuItem.Click, ShowVerboseLogsToolStripMenuItem.Click
        FilterGridView()
    End Sub


    Private Sub CopyButton_Click(sender As Object, e As EventArgs) Handles CopyToClipboardToolStripMenuItem.Click
        If MessageTextBox.Text <> "" Then
            Clipboard.SetText(MessageTextBox.Text)
        End If
    End Sub

    Private Sub ShowDetailsButton_Click(sender As Object, e As EventArgs) Handles ShowErrorDetailsToolStripMenuItem.Click
        XDIFMsgBox.ShowOnThread = Threading.Thread.CurrentThread
        ' First throws if no selected row holds an exception; the menu item is enabled only when
        ' SetMessageTextAndButton found such a row.
        XDIFMsgBox.ShowEx(CType(ExceptionsDataGridView.SelectedRows.OfType(Of DataGridViewRow).First(Function(dgvr) CType(dgvr.DataBoundItem, SmartViewEvent).IsException).DataBoundItem, SmartViewEvent).Exception)
    End Sub

    Private Sub SetMessageTextAndButton()
        With ShowErrorDetailsToolStripMenuItem
            .Enabled = ExceptionsDataGridView.SelectedRows.OfType(Of DataGridViewRow).Any(Function(dgvr) CType(dgvr.DataBoundItem, SmartViewEvent).IsException)
        End With

        If ExceptionsDataGridView.SelectedRows.Count = 0 Then
            MessageTextBox.Text = String.Empty
            Return
        End If

        ' Convert.ToString turns a Nothing cell value into an empty string.
        MessageTextBox.Text = Convert.ToString(ExceptionsDataGridView.SelectedRows(0).Cells(0).Value)

    End Sub

    Private Sub ExceptionsDataGridView_SelectionChanged(sender As Object, e As System.EventArgs) Handles ExceptionsDataGridView.SelectionChanged
        SetMessageTextAndButton()
    End Sub

    Private Sub _model_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _model.PropertyChanged
        ' The model may raise the event on another thread; BeginInvoke queues the work on the UI
        ' thread without blocking the caller.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub()
                                          FilterGridView()

                                          'Check 'auto scroll' menu item
                                          If AutoScrollToolStripMenuItem.Checked AndAlso ExceptionsDataGridView.RowCount > 0 Then
                                              ' New events are appended at the end of the list, so
                                              ' this brings them into view.
                                              ExceptionsDataGridView.FirstDisplayedScrollingRowIndex = ExceptionsDataGridView.RowCount - 1
                                          End If
                                      End Sub))
        Else
            FilterGridView()

            'Check 'auto scroll' menu item
            If AutoScrollToolStripMenuItem.Checked AndAlso ExceptionsDataGridView.RowCount > 0 Then
                ExceptionsDataGridView.FirstDisplayedScrollingRowIndex = ExceptionsDataGridView.RowCount - 1
            End If

        End If

    End Sub

    Private Sub ExceptionsDataGridView_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles ExceptionsDataGridView.DataBindingComplete
        ' After a Reset, such as the one from Clear, this removes any selection so no row starts
        ' out selected.
        If e.ListChangedType = ListChangedType.Reset Then
            ExceptionsDataGridView.ClearSelection()
        End If
    End Sub

    Private Sub ExceptionsView_Close(sender As System.Object, e As System.EventArgs) Handles Me.Close
        My.Settings.EventLogShowError = ShowErrorsToolStripMenuItem.Checked
        My.Settings.EventLogShowQuery = ShowQueryLogsToolStripMenuItem.Checked
        My.Settings.EventLogShowConfiguration = ShowConfigurationLogsToolStripMenuItem.Checked
        My.Settings.EventLogShowSystem = ShowSystemLogsToolStripMenuItem.Checked
        My.Settings.EventLogShowVerbose = ShowVerboseLogsToolStripMenuItem.Checked
        ' Persists the check states so that the next InitialiseView restores them.
        My.Settings.Save()
    End Sub

End Class
End Namespace
