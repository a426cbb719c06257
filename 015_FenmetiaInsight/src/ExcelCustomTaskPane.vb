' Shows the Insight task pane on a given Excel window and closes it when the user leaves the sheet
' or workbook it was used on. ActivateTaskPane runs under a lock. It reuses a cached pane for the
' window handle, disposes stale panes and hides the panes of other windows. When no pane fits, it
' creates one docked on the right. Window activate and deactivate hooks then disarm and arm a
' one-shot worksheet or workbook Deactivate handler. When that handler fires, the ribbon's pane is
' closed and the window and workbook hooks are dropped until the pane's visibility changes again.
' Each handler lives in a Shared field that also serves as an "already hooked" flag.
Imports System.Windows.Forms
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.ExcelDnaCOMProvider
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Friend NotInheritable Class ExcelCustomTaskPane

    ''' <summary>
    ''' Handler hooked on the active sheet's Deactivate. Other paths clear this reference without
    ''' unhooking it once they take over.
    ''' </summary>
    Private Shared _worksheet_DeactivateHandler As EventHandler
    Private Shared _workbook_DeactivateHandler As IWorkbookEventHandler
    Private Shared _windowDeactivate As IAppEventHandler
    Private Shared _windowActivate As IAppEventHandler
    ''' <summary>
    ''' Serializes ActivateTaskPane only; the hook and unhook methods take no lock.
    ''' </summary>
    Private Shared ReadOnly _taskPaneLock As New Object

    ''' <summary>
    ''' Each window hook is added only while its field is Nothing, so repeated calls from
    ''' TaskPaneVisibleStateChange never stack handlers.
    ''' </summary>
    Friend Shared Sub SetupDeActivateHandlers()
        If _windowDeactivate Is Nothing Then
            _windowDeactivate = New Global.Fenmetia.Insight.Interfaces.Excel.IAppEventHandler(
                Sub(sender As Object, wb As Global.Fenmetia.Insight.Interfaces.Excel.IWorkbook,
                    window As Global.Fenmetia.Insight.Interfaces.Excel.IWindow)
                    HandleDeactivate()
                End Sub)
            ExcelProviders.Application.Hook_WindowDeactivate(_windowDeactivate)
        End If

        If _windowActivate Is Nothing Then
            _windowActivate = New Global.Fenmetia.Insight.Interfaces.Excel.IAppEventHandler(
                Sub(sender As Object, wb As Global.Fenmetia.Insight.Interfaces.Excel.IWorkbook,
                    window As Global.Fenmetia.Insight.Interfaces.Excel.IWindow)
                    HandleActivate()
                End Sub)
            ExcelProviders.Application.Hook_WindowActivate(_windowActivate)
        End If
    End Sub
    ''' <summary>
    ''' Clearing the fields after unhooking is what lets a later SetupDeActivateHandlers hook again.
    ''' </summary>
    Friend Shared Sub RemoveWindowHandlers()
        If Not _windowDeactivate Is Nothing Then
            ExcelProviders.Application.Unhook_WindowDeactivate(_windowDeactivate)
            _windowDeactivate = Nothing
        End If

        If Not _windowActivate Is Nothing Then
            ExcelProviders.Application.Unhook_WindowActivate(_windowActivate)
            _windowActivate = Nothing
        End If

    End Sub

    ''' <summary>
    ''' On window activation the pending close is disarmed: the workbook hook is unhooked, and the
    ''' worksheet reference is only dropped, as the note below explains.
    ''' </summary>
    Private Shared Sub HandleActivate()

        ' While automation is sending, window switches are ignored, so the armed triggers stay as
        ' they were.
        If InsightUserControl.SendAutomation() Then Exit Sub

        If Not _workbook_DeactivateHandler Is Nothing Then
            ExcelProviders.Application.Unhook_WorkbookDeactivate(_workbook_DeactivateHandler)
            _workbook_DeactivateHandler = Nothing
        End If

        If Not _worksheet_DeactivateHandler Is Nothing Then
            'The worksheet deactivate event is overriden by the activate event.
            'Therefore, no need to remove the handler
            _worksheet_DeactivateHandler = Nothing
        End If

    End Sub

    ''' <summary>
    ''' On window deactivation, arms one close trigger. A protected active sheet gets a workbook
    ''' Deactivate hook, added only once. Otherwise any workbook hook is removed and the active
    ''' sheet's Deactivate is hooked.
    ''' </summary>
    Private Shared Sub HandleDeactivate()

        If InsightUserControl.SendAutomation() Then Exit Sub

        If Not ExcelProviders.Application.ActiveSheet Is Nothing Then
            If ExcelProviders.Application.ActiveSheet.ProtectContents Then
                If Not _worksheet_DeactivateHandler Is Nothing Then
                    'The worksheet deactivate event is overriden by a workbook deactivate event.
                    _worksheet_DeactivateHandler = Nothing
                End If

                If _workbook_DeactivateHandler Is Nothing Then
                    _workbook_DeactivateHandler = New Global.Fenmetia.Insight.Interfaces.Excel.IWorkbookEventHandler(AddressOf WorkbookProtectedDeactivated)
                    ExcelProviders.Application.Hook_WorkbookDeactivate(_workbook_DeactivateHandler)
                End If

                Exit Sub
            End If
        End If

        ' An unprotected sheet switches from the workbook trigger to the sheet trigger.
        If Not _workbook_DeactivateHandler Is Nothing Then
            ExcelProviders.Application.Unhook_WorkbookDeactivate(_workbook_DeactivateHandler)
            _workbook_DeactivateHandler = Nothing
        End If

        'Hook worksheet deactivate
        If Not ExcelProviders.Application.ActiveSheet Is Nothing Then
            _worksheet_DeactivateHandler =
                New EventHandler(AddressOf WorksheetDeactivated)
            ExcelProviders.Application.ActiveSheet.Hook_Deactivate(_worksheet_DeactivateHandler)
        End If

    End Sub

    ''' <summary>
    ''' Runs when whichever trigger was armed fires. It closes the pane and drops the window and
    ''' workbook hooks, so nothing reacts until the pane is shown or hidden again and
    ''' TaskPaneVisibleStateChange rehooks.
    ''' </summary>
    Private Shared Sub WorksheetDeactivated(sender As Object, e As EventArgs)
        'Close Ribbon task pane
        ExcelRibbon.CloseTaskPane()

        RemoveWindowHandlers()

        If Not _workbook_DeactivateHandler Is Nothing Then
            ExcelProviders.Application.Unhook_WorkbookDeactivate(_workbook_DeactivateHandler)
            _workbook_DeactivateHandler = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Routes the workbook event into the worksheet path and passes the current active sheet as
    ''' sender, which that path does not read.
    ''' </summary>
    Private Shared Sub WorkbookProtectedDeactivated(sender As Object, e As EventArgs)
        WorksheetDeactivated(ExcelProviders.Application.ActiveSheet, Nothing)
    End Sub

    Friend Shared Sub ActivateTaskPane(nativeWindow As IntPtr)
        SyncLock _taskPaneLock
            ' This Static local keeps the pane found for a window between calls. It is discarded
            ' just below when its window is gone or has a different handle.
            Static nativeWindowTask As ICustomTaskPane

            Dim xlAdd = ExcelProviders.Application.OriginalApplication
            If Not nativeWindowTask Is Nothing AndAlso (nativeWindowTask.Window Is Nothing OrElse nativeWindowTask.Window.Handle <> nativeWindow) Then
                nativeWindowTask = Nothing
            End If
            If Not InsightAddIn.CustomTaskPanes Is Nothing Then
                If Not nativeWindowTask Is Nothing Then
                    If Not nativeWindowTask.Visible Then
                        nativeWindowTask.Visible = True
                    End If
                Else
                    ' Sweeps every pane. Panes without a window, with a hidden window or without
                    ' content are disposed. The pane on nativeWindow is shown, and panes of other
                    ' windows are hidden.
                    For Each taskPane In InsightAddIn.CustomTaskPanes
                        If taskPane.Window Is Nothing Then
                            taskPane.Dispose()
                        ElseIf Not xlAdd.IsWindowVisible(taskPane.Window) Then
                            taskPane.Dispose()
                        ElseIf taskPane.ContentControl Is Nothing Then
                            taskPane.Dispose()
                        ElseIf taskPane.Window.Handle = nativeWindow Then
                            ' Caches the pane only when it was hidden. A pane that was already
                            ' visible leaves the cache empty, so the block below adds a new pane.
                            nativeWindowTask = If(taskPane.Visible, Nothing, taskPane)
                            taskPane.Visible = True
                        Else
                            taskPane.Visible = False
                        End If
                    Next
                End If

            End If

            ' Reached when no pane matched. The new pane is docked right on the active window's
            ' handle rather than on nativeWindow, and then the deactivate hooks are set up.
            If nativeWindowTask Is Nothing Then
                Dim newInstance = New CustomTaskPaneFactory(GetType(InsightPaneControl), My.Resources.Excel_Task_Pane_Title)
                AddHandler newInstance.VisibleStateChange, AddressOf TaskPaneVisibleStateChange
                InsightAddIn.Ribbon.AddToTaskPanes(
                    newInstance,
                    Excel.XlCTPDockPosition.xlCTPDockPositionRight, ExcelProviders.Application.ActiveWindow.Handle)

                AddHandler newInstance.VisibleStateChange, AddressOf TaskPaneVisibleStateChange

                SetupDeActivateHandlers()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shown or hidden, the pane rehooks the window events that WorksheetDeactivated removed; the
    ''' null checks make repeated calls harmless.
    ''' </summary>
    Private Shared Sub TaskPaneVisibleStateChange(sender As Object, e As EventArgs)

        'Hook window change events
        SetupDeActivateHandlers()

    End Sub

End Class
End Namespace
