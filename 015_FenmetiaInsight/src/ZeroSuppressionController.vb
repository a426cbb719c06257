Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Shows the ZeroSuppression view beside the active sheet (modeless, so ranges can be picked on
    ''' the sheet), loaded from the sheet's suppression names, and writes the settings back to the
    ''' sheet when the user saves.
    ''' </summary>
    Friend NotInheritable Class ZeroSuppressionController

        ''' <summary>
        ''' Both are replaced by each ShowForm call, and the handlers act on the latest form and
        ''' view.
        ''' </summary>
        Private _form As InsightForm(Of ZeroSuppression)
        Private _view As ZeroSuppression
        ''' <summary>
        ''' There is one view model per controller, reloaded from the active sheet on every
        ''' ShowForm. A reopened form therefore shows what was last persisted, not unsaved edits.
        ''' </summary>
        Private ReadOnly _viewModel As ISuppressionViewModel = New SuppressionViewModel()

        Friend Sub ShowForm()
            ' The model is loaded before InitialiseView so that the view opens showing the sheet's
            ' current settings.
            _viewModel.LoadFromWorksheet()
            _form = InsightFormFactory.GetFixedInsightForm(Of ZeroSuppression)("Define Suppression")
            _view = _form.ChildControl
            _view.InitialiseView(_viewModel)

            AddHandler _view.SaveAndClose, AddressOf View_SaveAndClose
            AddHandler _view.Cancel, AddressOf View_Cancel
            AddHandler _form.Activated, AddressOf _view.Suppression_Activated
            AddHandler _form.FormClosed, AddressOf Form_FormClosed
            ' Excel's selection changes reach the view so the user can pick ranges on the sheet
            ' while the form stays open. Form_FormClosed removes this handler with the same
            ' target.
            AddHandler ExcelProviders.Application.SheetSelectionChange, AddressOf _view.Excel_SheetSelectionChange

            ' Shown modeless and owned by Excel's window, so the sheet stays usable behind it.
            _form.ShowUsingExcelContext(ExcelWindow.GetWin32Window())
        End Sub

        Private Sub View_SaveAndClose(sender As Object, e As SaveSuppressionEventArgs)
            Dim stateManager As New ExcelStateManager
            Try
                ' Excel is switched to manual while the names are written. Finally restores it
                ' whether persisting succeeds or throws.
                stateManager.SetToManual()
                ' If PersistToWorksheet throws, the error is shown and the form stays open, so the
                ' user can correct the ranges and save again.
                _viewModel.SuppressionRange = e.SuppressionRange
                _viewModel.ExcludeRange = e.ExcludeRange
                _viewModel.TriggerRanges = e.TriggerRanges
                _viewModel.SuppressionOnRefresh = e.SuppressionOnRefresh
                _viewModel.SuppressionOnTriggers = e.SuppressionOnTriggers
                _viewModel.PersistToWorksheet()
                ' Closing raises FormClosed, whose handler unhooks the Excel and view events.
                _form.Close()
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            Finally
                stateManager.RestoreFromManual()
            End Try
        End Sub

        Private Sub View_Cancel(sender As Object, e As EventArgs)
            _form.Close()
        End Sub

        Private Sub Form_FormClosed(sender As Object, e As FormClosedEventArgs)
            ' Each RemoveHandler uses the same AddressOf target as its AddHandler in ShowForm,
            ' which is what lets it detach.
            RemoveHandler ExcelProviders.Application.SheetSelectionChange, AddressOf _view.Excel_SheetSelectionChange
            RemoveHandler _view.SaveAndClose, AddressOf View_SaveAndClose
            RemoveHandler _view.Cancel, AddressOf View_Cancel
            _view.ClosingView()
            _view.Suppression_FormClosed(sender, e)
        End Sub

    End Class

    ''' <summary>
    ''' Shows the events the add-in logged (ExceptionsView over the events view model).
    ''' </summary>
    Friend NotInheritable Class ExceptionsViewController

        Private ReadOnly _viewModel As IEventsViewModel
        Private _form As InsightForm(Of ExceptionsView)

        Friend Sub New(viewModel As IEventsViewModel)
            _viewModel = viewModel
        End Sub

        Friend Sub ShowForm()
            ' Events are tidied before the view reads the model.
            _viewModel.TidyEvents()
            _form = InsightFormFactory.GetSizeableInsightForm(Of ExceptionsView)(AppSettingshelpers.ProductName & " Events")
            Dim view = _form.ChildControl
            view.InitialiseView(_viewModel)
            AddHandler view.Close, AddressOf View_Close
            ' The lambda captures this view, so closing the form unhooks its Close event from this
            ' controller.
            AddHandler _form.FormClosed, Sub(s, e) RemoveHandler view.Close, AddressOf View_Close
            _form.ShowUsingExcelContext(ExcelWindow.GetWin32Window())
        End Sub

        Private Sub View_Close(sender As Object, e As EventArgs)
            _form.Close()
        End Sub

    End Class

    ''' <summary>
    ''' Shows the cache diagnostics of the data engine (DiagnosticsExplorer).
    ''' </summary>
    Friend NotInheritable Class DiagnosticsController

        Friend Sub ShowForm()
            Dim form = InsightFormFactory.GetSizeableInsightForm(Of DiagnosticsExplorer)("Cache Diagnostics")
            Dim view = form.ChildControl
            ' Diagnostics are assigned before InitialiseView. UpdateUI(True) runs only after the
            ' form is shown.
            view.Diagnostics = CacheDiagnostics.Instance
            view.InitialiseView()
            form.ShowUsingExcelContext(ExcelWindow.GetWin32Window())
            view.UpdateUI(True)
        End Sub

    End Class
End Namespace
