' Ribbon and context-menu commands for the add-in, each a public shared entry point, with the ones
' marked as hidden macro-type Excel functions run as Excel macros. Most commands follow one
' pattern: check that Excel is ready, ask for confirmation or show a dialog, put Excel into an
' ExcelStateManager's manual state, do the work through helpers such as DropFormulasHelper,
' RefreshHelpers or ListAndTableFunctions, and restore the state in a Finally block, with errors
' shown through XDIFMsgBox. Drilldown commands run their queries on background tasks and come back
' to Excel through ExcelAsyncUtil.QueueAsMacro before they touch a workbook. Several commands end
' by scheduling the FixSheetSelection macro with Application.OnTime. Shared state crosses the
' commands: the RefreshHelpers.RefreshLockedCells choice, the ExcelHandlers semaphore and the data
' engine's busy and cancellation flags.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports ExcelDna.Integration
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Diagnostics
Imports ExcelInterfaces = Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight
    ''' <summary>
    '''   Utility functions to implement the ribbon menu items
    ''' </summary>
    Public NotInheritable Class MenuItems

#Region "Constants"

        ''' <summary>
        ''' These message texts are read from the resource helper once, when the class's shared
        ''' fields are first initialised, and are then kept for the life of the add-in.
        ''' </summary>
        Private Shared ReadOnly lDropText As String = _
                ResourceHelper.GetString("Messages\General", "Drop_Formulas_Warning")

        Private Shared ReadOnly lLockText As String = _
                ResourceHelper.GetString("Messages\General", "Lock_Formulas_Warning")

        ''' <summary>
        ''' Format string for the unlock confirmations: placeholder 0 receives the scope text
        ''' (selected range, selected worksheets or current workbook) and placeholder 1 the product
        ''' name.
        ''' </summary>
        Private Shared ReadOnly lUnlockText As String = _
                ResourceHelper.GetString("Messages\General", "Unlock_Formulas_Warning")

#End Region


#Region "Automation Buttons"

        ''' <summary>
        ''' Excel's Application.Run takes a macro name followed by up to 30 optional arguments; all
        ''' 30 are passed as Nothing, so the IndexMaintenanceButton_Command macro runs with no
        ''' values, started as an Excel macro call rather than as a direct method call.
        ''' </summary>
        Public Shared Sub IndexMaintenanceButton_Click()
            ExcelProviders.Application.Run("IndexMaintenanceButton_Command",
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Same Run pattern as the index maintenance button, here targeting the
        ''' DefineBudgetRangesButton_Command macro.
        ''' </summary>
        Public Shared Sub DefineBudgetRangesButton_Click()
            ExcelProviders.Application.Run("DefineBudgetRangesButton_Command",
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Same Run pattern, targeting the BuildImportSheetButton_Command macro.
        ''' </summary>
        Public Shared Sub BuildImportSheetButton_Click()
            ExcelProviders.Application.Run("BuildImportSheetButton_Command",
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

#End Region

        ''' <summary>
        ''' The automation commands hand straight over to SharedCallbacks; there is no readiness
        ''' check or error handling at this level, so any of that rests with the callee.
        ''' </summary>
        Public Shared Sub DefineAutomation_Command()
            SharedCallbacks.DefineAutomationRanges()
        End Sub

        Public Shared Sub AutomationPrint_Command()
            SharedCallbacks.AutomationPrint()
        End Sub

        Public Shared Sub AutomationSave_Command()
            SharedCallbacks.AutomationSave()
        End Sub

        Public Shared Sub AutomationEmail_Command()
            SharedCallbacks.AutomationEmail()
        End Sub

        ''' <summary>
        ''' Same Run pattern as the automation buttons, targeting the ChartButton_Command macro.
        ''' </summary>
        Public Shared Sub ChartButton_Click()
            ExcelProviders.Application.Run("ChartButton_Command",
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Both pivot inserts go through the same SharedCallbacks.InsertList entry point; only the
        ''' object type differs, PivotTable here and FlattenedPivotTable for the tabular variant.
        ''' </summary>
        Public Shared Sub InsertPivotTable_Command()
            SharedCallbacks.InsertList(XDIFObjectType.PivotTable)
        End Sub

        Public Shared Sub InsertTabularPivotTable_Command()
            SharedCallbacks.InsertList(XDIFObjectType.FlattenedPivotTable)
        End Sub

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditColumnsActivePivotTable() As Object
            ' Starts as False and only changes if UpdateListColumns returns, so an exception
            ' thrown before then still leads to the cell being reselected in Finally.
            Dim lCancelled As Boolean
            Dim lActiveCell As ExcelInterfaces.IRange = ExcelProviders.Application.ActiveCell
            Try
                ' The data object under the active cell is converted with CType to PivotTable;
                ' when the cell holds another kind of object the cast throws, and the handler
                ' below shows that error.
                lCancelled = ListAndTableFunctions.UpdateListColumns(CType(RangeHelpers.GetDataObject(lActiveCell), PivotTable))
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            Finally
                ' The active cell is reselected unless the user cancelled the column edit, giving
                ' back a single-cell selection after the edit or after an error.
                If Not lCancelled Then lActiveCell.Select()
            End Try

            ' Excel ignores the return value of this hidden macro; Nothing is returned on every
            ' path.
            Return Nothing
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFContextMenuEditPivotObject() As Object

            ' The active cell is captured first so the cancel callback can return to it after the
            ' whole object has been selected.
            Dim lActiveCell = ExcelProviders.Application.ActiveCell
            Try
                Dim lPivotTable = CType(RangeHelpers.GetDataObject(lActiveCell), PivotTable)

                ' The object's destination range is looked up by its unique id, so the whole pivot
                ' area becomes the selection while it is being edited.
                Dim oRg = NameManager.GetDestinationRange(lPivotTable.UniqueId, ExcelProviders.Application)
                oRg.Select()
                ' Activate on a cell inside the current selection moves the active cell without
                ' shrinking the selection, so the pivot stays highlighted with the original cell
                ' still active.
                lActiveCell.Activate()

                ' The callback receives the result of the edit; only the "Cancel" result collapses
                ' the selection back to the starting cell, with TrySelect used for that step.
                ListAndTableFunctions.UpdatePivotTable(lPivotTable, Sub(result As String)
                                                                        If result = "Cancel" Then lActiveCell.TrySelect()
                                                                    End Sub)

            Catch ex As Exception

                XDIFMsgBox.ShowEx(ex)

            End Try

            Return Nothing

        End Function

        Public Shared Sub Activate_Command()
            SharedCallbacks.Activate()
        End Sub

        Public Shared Sub Configure_Command()

            ' The title is filled in only when it is empty, so a title set elsewhere is kept, and
            ' any message raised by the configuration callback carries the product name.
            If String.IsNullOrEmpty(XDIFMsgBox.Title) Then XDIFMsgBox.Title = AppSettingshelpers.ProductName

            SharedCallbacks.Configure()
        End Sub

        Public Shared Sub ConfigureUser_Command()

            ' Same title default as Configure_Command, applied before the user-level configuration
            ' callback runs.
            If String.IsNullOrEmpty(XDIFMsgBox.Title) Then XDIFMsgBox.Title = AppSettingshelpers.ProductName

            SharedCallbacks.ConfigureUser()
        End Sub

        Public Shared Sub About_Command()
            SharedCallbacks.About()
        End Sub

        ''' <summary>
        ''' Check to see if Excel is in a ready state.
        ''' </summary>
        Private Shared Function CheckExcel() As Boolean

            ' Turns the exception-based readiness check into a Boolean: the reason is shown to the
            ' user here, once, so callers only need to exit when False comes back.
            Try
                SharedCallbacks.CheckExcelIsReady()
                Return True
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Locks or drops the formulas in the current selection, in the mode the user picks in the
        ''' dialog, and reports how many were handled.
        ''' </summary>
        Public Shared Sub LockFormulasRange_Command()

            If Not CheckExcel() Then Exit Sub

            ' Using disposes the dialog on every path, including an exception thrown while the
            ' work runs.
            Using helper As New LockFormulasDialog With {.SelectionType = SelectionType.Range}

                If helper.ShowDialog(ExcelWindow.GetWin32Window) = DialogResult.OK Then

                    Dim stateManager As New ExcelStateManager

                    Try

                        ' Excel goes into the manager's manual state before any cell changes; the
                        ' Finally below undoes it whether the work succeeds or throws.
                        stateManager.SetToManual()

                        Dim lSelection = ExcelProviders.Application.Selection
                        ' A selection that is not a range, such as a chart or shape, gives Nothing
                        ' here, and the command then ends without changing anything or showing a
                        ' message.
                        Dim lDropRange As ExcelInterfaces.IRange = TryCast(lSelection, ExcelInterfaces.IRange)

                        If lDropRange IsNot Nothing Then

                            ' The chosen DropMode goes to Drop together with the range, and the
                            ' returned count feeds the confirmation message.
                            Dim lDropCount = DropFormulasHelper.Drop(lDropRange, True, helper.DropMode, Nothing)

                            ' Lock mode reports with the "Formulas_Locked" text; every other mode
                            ' uses "Formulas_Dropped", with the same count in either case.
                            Select Case helper.DropMode

                                Case DropMode.Lock

                                    ' QueueAsMacro queues the message box to run after this
                                    ' command has returned, so it appears only after the Finally
                                    ' block has restored Excel's state; the lambda captures the
                                    ' count it shows.
                                    ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                    MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Locked"),
                                                                                                  lDropCount),
                                                                                    AppSettingshelpers.ProductName,
                                                                                    MessageBoxButtons.OK,
                                                                                    MessageBoxIcon.Information)
                                                                End Sub)

                                Case Else
                                    ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                    MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Dropped"),
                                                                                                  lDropCount),
                                                                                    AppSettingshelpers.ProductName,
                                                                                    MessageBoxButtons.OK,
                                                                                    MessageBoxIcon.Information)
                                                                End Sub)

                            End Select

                        End If

                    Catch ex As Exception

                        ' The failure text is chosen from the mode the user asked for, so a failed
                        ' lock and a failed drop read differently.
                        If helper.DropMode = DropMode.Lock Then
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Locking_Formulas_Failed"), ex)
                        Else
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Dropping_Formulas_Failed"), ex)
                        End If

                    Finally

                        stateManager.RestoreFromManual()

                    End Try
                End If
            End Using
        End Sub


        ''' <summary>
        ''' Works on every sheet selected in the active window: Lock mode calls
        ''' DropFormulasHelper.Lock, and every other mode calls Drop with True, without passing the
        ''' mode on.
        ''' </summary>
        Public Shared Sub LockFormulas_Command()

            If Not CheckExcel() Then Exit Sub

            Using helper As New LockFormulasDialog With {.SelectionType = SelectionType.MultipleSheets}

                If helper.ShowDialog(ExcelWindow.GetWin32Window) = DialogResult.OK Then

                    Dim stateManager As New ExcelStateManager

                    Try

                        stateManager.SetToManual()

                        Select Case helper.DropMode

                            Case DropMode.Lock

                                ' Lock receives the selected-sheets collection and returns the
                                ' count of locked formulas shown in the message.
                                Dim lLockCount = DropFormulasHelper.Lock(ExcelProviders.Application.ActiveWindow.SelectedSheets)

                                ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Locked"),
                                                                                              lLockCount),
                                                                                AppSettingshelpers.ProductName,
                                                                                MessageBoxButtons.OK,
                                                                                MessageBoxIcon.Information)
                                                            End Sub)

                            Case Else

                                ' In the sheet-level drop the mode is not forwarded; only the Lock
                                ' versus other split made here decides the operation.
                                Dim lDropCount = DropFormulasHelper.Drop(ExcelProviders.Application.ActiveWindow.SelectedSheets, True)

                                ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Dropped"),
                                                                                              lDropCount),
                                                                                AppSettingshelpers.ProductName,
                                                                                MessageBoxButtons.OK,
                                                                                MessageBoxIcon.Information)
                                                            End Sub)

                        End Select

                    Catch ex As Exception

                        If helper.DropMode = DropMode.Lock Then
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Locking_Formulas_Failed"), ex)
                        Else
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Dropping_Formulas_Failed"), ex)
                        End If

                    Finally

                        stateManager.RestoreFromManual()

                    End Try
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Takes the same steps as LockFormulas_Command, on the sheets selected in the active
        ''' window, with the dialog set to the multiple-sheets selection type.
        ''' </summary>
        Public Shared Sub LockFormulasWorksheet_Command()

            If Not CheckExcel() Then Exit Sub

            Using helper As New LockFormulasDialog With {.SelectionType = SelectionType.MultipleSheets}

                If helper.ShowDialog(ExcelWindow.GetWin32Window) = DialogResult.OK Then

                    Dim stateManager As New ExcelStateManager

                    Try

                        stateManager.SetToManual()

                        Select Case helper.DropMode

                            Case DropMode.Lock

                                Dim lLockCount = DropFormulasHelper.Lock(ExcelProviders.Application.ActiveWindow.SelectedSheets)

                                ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Locked"),
                                                                                              lLockCount),
                                                                                AppSettingshelpers.ProductName,
                                                                                MessageBoxButtons.OK,
                                                                                MessageBoxIcon.Information)
                                                            End Sub)

                            Case Else

                                Dim lDropCount = DropFormulasHelper.Drop(ExcelProviders.Application.ActiveWindow.SelectedSheets, True)

                                ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Dropped"),
                                                                                              lDropCount),
                                                                                AppSettingshelpers.ProductName,
                                                                                MessageBoxButtons.OK,
                                                                                MessageBoxIcon.Information)
                                                            End Sub)

                        End Select

                    Catch ex As Exception

                        If helper.DropMode = DropMode.Lock Then
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Locking_Formulas_Failed"), ex)
                        Else
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Dropping_Formulas_Failed"), ex)
                        End If

                    Finally

                        stateManager.RestoreFromManual()

                    End Try
                End If
            End Using
        End Sub


        ''' <summary>
        ''' Workbook-wide variant: Lock or Drop receives the active workbook instead of a sheet
        ''' selection, and the dialog is set to the workbook selection type.
        ''' </summary>
        Public Shared Sub LockFormulasWorkbook_Command()

            If Not CheckExcel() Then Exit Sub

            Using helper As New LockFormulasDialog With {.SelectionType = SelectionType.Workbook}

                If helper.ShowDialog(ExcelWindow.GetWin32Window) = DialogResult.OK Then

                    Dim stateManager As New ExcelStateManager

                    Try

                        stateManager.SetToManual()

                        Select Case helper.DropMode

                            Case DropMode.Lock

                                Dim lLockCount = DropFormulasHelper.Lock(ExcelProviders.Application.ActiveWorkbook)

                                ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Locked"),
                                                                                              lLockCount),
                                                                                AppSettingshelpers.ProductName,
                                                                                MessageBoxButtons.OK,
                                                                                MessageBoxIcon.Information)
                                                            End Sub)

                            Case Else

                                ' Drop is called with the whole active workbook and True; the
                                ' count it returns is reported just as for the sheet variants.
                                Dim lDropCount = DropFormulasHelper.Drop(ExcelProviders.Application.ActiveWorkbook, True)

                                ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Dropped"),
                                                                                              lDropCount),
                                                                                AppSettingshelpers.ProductName,
                                                                                MessageBoxButtons.OK,
                                                                                MessageBoxIcon.Information)
                                                            End Sub)

                        End Select

                    Catch ex As Exception

                        If helper.DropMode = DropMode.Lock Then
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Locking_Formulas_Failed"), ex)
                        Else
                            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Dropping_Formulas_Failed"), ex)
                        End If

                    Finally

                        stateManager.RestoreFromManual()

                    End Try
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Retries DropFormulasHelper.ReapplyFilters about once a second until it succeeds. Each
        ''' attempt that finds queries running or the data engine busy resets the budget to 90, so
        ''' the loop waits out busy periods indefinitely; each failed attempt while idle costs one,
        ''' so about 90 failed idle attempts end it. Example: busy for five attempts (counter stays
        ''' 90), then two failures (89, 88), then success sets 0 and no further attempt is
        ''' scheduled.
        ''' </summary>
        Private Shared Sub StartReapplyFiltersLoop()

            ' Captured by the lambda below and shared across all of its runs, so the counter
            ' survives from one delayed attempt to the next.
            Dim lIterations = 90
            ' The lambda refers to the appFix variable itself; by the time any delay finishes the
            ' variable already holds this delegate, so each run can queue the next one.
            Dim appFix As ExcelAction = Sub()

                                            If QueryExecuter.QueriesExecuting OrElse Globals.DataEngine.IsBusy Then
                                                lIterations = 90

                                            ElseIf Not DropFormulasHelper.ReapplyFilters(ExcelProviders.Application) Then
                                                lIterations -= 1

                                            Else
                                                ' Success sets the counter to 0, which stops the
                                                ' rescheduling test below.
                                                lIterations = 0

                                            End If

                                            ' Task.Delay continues on a thread-pool thread, so the
                                            ' next attempt is queued with QueueAsMacro to bring it
                                            ' back to Excel's thread before ReapplyFilters touches
                                            ' the workbook.
                                            If lIterations > 0 Then Task.Delay(1000).ContinueWith(Sub() ExcelAsyncUtil.QueueAsMacro(appFix))

                                        End Sub
            ' The first attempt runs at once on the caller's thread, while the calling command is
            ' still inside its manual state; later attempts all come through the macro queue.
            appFix.Invoke()

        End Sub


        ''' <summary>
        ''' Unlocks the formulas in the selected range after confirmation, reports the number of
        ''' cells affected and then starts the filter re-application loop.
        ''' </summary>
        Public Shared Sub UnlockFormulasRange_Command()

            If Not CheckExcel() Then Exit Sub

            ' prompt the user if they are sure
            Dim lResults = MessageBox.Show(String.Format(
                                            lUnlockText,
                                            ResourceHelper.GetString("InsightStrings", "Selected_Range"),
                                            AppSettingshelpers.ProductName),
                                    AppSettingshelpers.ProductName,
                                    MessageBoxButtons.OKCancel,
                                    MessageBoxIcon.Information)

            ' Anything other than OK, including closing the box, leaves before Excel's state is
            ' touched.
            If Not (lResults = DialogResult.OK) Then Exit Sub

            ' unlock the formulas
            Dim lStateManager As New ExcelStateManager

            Try
                lStateManager.SetToManual()

                Dim lSelection = ExcelProviders.Application.Selection
                Dim lSheetCount = 0

                ' A selection that is not a range skips the unlock but still shows the message,
                ' with a count of 0.
                Dim lRange As ExcelInterfaces.IRange = TryCast(lSelection, ExcelInterfaces.IRange)

                If lRange IsNot Nothing Then

                    Dim lRanges = DropFormulasHelper.Unlock(lRange)
                    ' Unlock returns the ranges it changed; the figure reported is their total
                    ' cell count.
                    lSheetCount = lRanges.TotalCellCount()

                End If

                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Unlocked"),
                                                lSheetCount),
                                AppSettingshelpers.ProductName,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)

                ' Runs after the message box closes and before Finally, so the first filter
                ' attempt happens while Excel is still in manual state.
                StartReapplyFiltersLoop()

            Catch ex As Exception
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Unlocking_Formulas_Failed"), ex)

            Finally
                lStateManager.RestoreFromManual()

            End Try

        End Sub


        ''' <summary>
        ''' Sheet-level unlock: the count comes straight from Unlock on the window's selected
        ''' sheets, then the same message and filter loop follow as for the range variant.
        ''' </summary>
        Public Shared Sub UnlockFormulasWorksheet_Command()

            If Not CheckExcel() Then Exit Sub

            ' prompt the user if they are sure
            Dim lResults = MessageBox.Show(String.Format(
                                            lUnlockText,
                                            ResourceHelper.GetString("InsightStrings", "Selected_Worksheets"),
                                            AppSettingshelpers.ProductName),
                                    AppSettingshelpers.ProductName,
                                    MessageBoxButtons.OKCancel,
                                    MessageBoxIcon.Information)

            If Not (lResults = DialogResult.OK) Then Exit Sub

            ' unlock the formulas
            Dim lStateManager As New ExcelStateManager

            Try
                lStateManager.SetToManual()

                Dim lSheetCount = DropFormulasHelper.Unlock(ExcelProviders.Application.ActiveWindow.SelectedSheets)

                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Unlocked"),
                                                lSheetCount),
                                AppSettingshelpers.ProductName,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)

                StartReapplyFiltersLoop()

            Catch ex As Exception
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Unlocking_Formulas_Failed"), ex)

            Finally
                lStateManager.RestoreFromManual()

            End Try

        End Sub


        ''' <summary>
        ''' Workbook-level unlock over the active workbook, using the same confirmation, reporting
        ''' and filter loop as the other unlock commands.
        ''' </summary>
        Public Shared Sub UnlockFormulasWorkbook_Command()

            If Not CheckExcel() Then Exit Sub

            ' prompt the user if they are sure
            Dim lResults = MessageBox.Show(String.Format(
                                            lUnlockText,
                                            ResourceHelper.GetString("InsightStrings", "Current_Workbook"),
                                            AppSettingshelpers.ProductName),
                                    AppSettingshelpers.ProductName,
                                    MessageBoxButtons.OKCancel,
                                    MessageBoxIcon.Information)

            If Not (lResults = DialogResult.OK) Then Exit Sub

            ' unlock the formulas
            Dim lStateManager As New ExcelStateManager

            Try
                lStateManager.SetToManual()

                Dim lSheetCount = DropFormulasHelper.Unlock(ExcelProviders.Application.ActiveWorkbook)

                MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\General", "Formulas_Unlocked"),
                                                lSheetCount),
                                AppSettingshelpers.ProductName,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)

                StartReapplyFiltersLoop()

            Catch ex As Exception
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Unlocking_Formulas_Failed"), ex)

            Finally
                lStateManager.RestoreFromManual()

            End Try

        End Sub

        ''' <summary>
        ''' Only InsightException is caught here; any other exception from the readiness check or
        ''' the options dialog leaves this method.
        ''' </summary>
        Public Shared Sub RefreshOptions_Command()
            Try
                SharedCallbacks.CheckExcelIsReady()
                Using lBox As New RefreshOptions
                    ' The dialog is parented to Excel's native window and disposed by Using once
                    ' it closes.
                    lBox.ShowDialog(ExcelProviders.Application.NativeWindow)
                End Using
            Catch ex As InsightException
                XDIFMsgBox.ShowEx(ex)
            End Try
        End Sub

        Public Shared Sub Diagnostics_Command()
            ' CountersDialog is a single shared instance; it is shown only when not already
            ' visible, so repeated clicks do not reopen it.
            If Not CountersDialog.Instance.Visible Then
                CountersDialog.Instance.ShowUsingExcelContext(ExcelProviders.Application.NativeWindow)
            End If
        End Sub

#Region "Drilldown Functions"

        ''' <summary>
        ''' The context menu command that enables a drilldown definition with data on the screen to be inserted into a workbook
        ''' </summary>
        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFCompare() As Integer

            ' Builds a drilldown from two selected formula cells, one read with group functions
            ' and one with non-group functions, runs both queries, merges their results and
            ' inserts the merged drilldown on a new sheet.
            Dim application = ExcelProviders.Application

            ' The Parameter of the command-bar control that fired the command picks which
            ' drilldown to use; blank or whitespace means 0, and CInt throws if it is not numeric.
            Dim lTIndex = 0
            Dim lcommandBarControl = application.CommandBars.ActionControl
            If Not String.IsNullOrWhiteSpace(lcommandBarControl.Parameter) Then lTIndex = CInt(lcommandBarControl.Parameter)

            ' The protection test happens here before the Try, so a protected workbook stops the
            ' command with an InsightException that reaches the caller.
            Dim lWorkbook = application.ActiveWorkbook.Clone

            If lWorkbook.ProtectStructure Or lWorkbook.ProtectWindows Then
                Throw New InsightException(ResourceHelper.GetString("Messages\General", "Cannot_Insert_Drilldown_Workbook_Protected"))
            End If

            ' Only a range selection proceeds; any other selection makes the function end without
            ' doing anything.
            Dim lCurrentCell = TryCast(application.Selection, ExcelInterfaces.IRange)

            If lCurrentCell IsNot Nothing Then
                Dim lStateManager As New ExcelStateManager

                Try

                    ' The cells of all areas are flattened into one list, and the first two are
                    ' used below, so the selection has to span at least two cells, for example two
                    ' cells picked with Ctrl-click.
                    Dim lcells As IList(Of ExcelInterfaces.IRange) = lCurrentCell.Areas.ToCellList
                    Dim lFormulaStrings = lCurrentCell.FormulaStrings
                    Dim lGroupFunctions As New List(Of [Function])
                    Dim lNonGroupFunctions As New List(Of [Function])
                    ' Returns drilldowns keyed by formula text and fills the two function lists;
                    ' with only one formula string, Skip(1).First throws and the general handler
                    ' shows the error.
                    Dim lDrilldowns = RangeHelpers.GetComparableDrillDowns(lFormulaStrings.First,
                    lFormulaStrings.Skip(1).First, lGroupFunctions, lNonGroupFunctions)

                    Dim lGroupFunction = lGroupFunctions.First
                    Dim lNonGroupFunction = lGroupFunctions.First

                    Dim lDataDrilldowns As New List(Of DataDrilldown)

                    ' Index 0 is read with the group functions and index 1 with the non-group
                    ' functions; each cell gets a DataDrilldown built from the drilldown that the
                    ' control's index selects for its own formula.
                    For lIndex = 0 To 1

                        Dim lUserValues = RangeHelpers.GetUserValuesFromCellText(lFormulaStrings.ElementAtOrDefault(lIndex),
                                                     If(lIndex = 0, lGroupFunctions, lNonGroupFunctions), 0)

                        ' The values pulled from the formula text are turned into formulas before
                        ' being stored on the drilldown.
                        lUserValues = FixUserValueEmbeddedFunctions(application, lUserValues)
                        Dim lDataDrilldown = New DataDrilldown(lcells(lIndex), lDrilldowns(lFormulaStrings.ElementAtOrDefault(lIndex)).ElementAtOrDefault(lTIndex))
                        lDataDrilldown.UserValues = lUserValues
                        lDataDrilldowns.Add(lDataDrilldown)
                    Next

                    SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())

                    ' The wait cursor set here goes back to the default in Finally, on every path.
                    application.Cursor = ExcelInterfaces.xlMousePointer.xlWait
                    Dim lTasks As New List(Of Task)
                    ' Both queries run in parallel on the thread pool, and Task.WaitAll blocks
                    ' Excel's thread until both finish. A failure in either arrives as an
                    ' AggregateException and is shown by the general handler.
                    For Each lItem In lDataDrilldowns
                        lTasks.Add(Task.Run(Sub() lItem.ExecuteQuery()))
                    Next
                    Task.WaitAll(lTasks.ToArray)
                    ' The first drilldown whose query produced a table becomes the target; if
                    ' neither produced one, First throws and the handler shows it.
                    Dim lFirstDataDrilldown = lDataDrilldowns.First(Function(dd As DataDrilldown) dd.DataTableToInsert IsNot Nothing)
                    ' SkipWhile only skips leading matches: if the target is item 0, this yields
                    ' item 1; if the target is item 1, nothing is skipped and item 0 comes back.
                    ' Either way the other drilldown is merged in.
                    Dim lNonFirstDataDrilldown = lDataDrilldowns.SkipWhile(Function(dd As DataDrilldown) dd Is lFirstDataDrilldown).First()
                    lFirstDataDrilldown.MergeWith(lNonFirstDataDrilldown)

                    Dim lDrilldown = CType(lFirstDataDrilldown.XDIFObject, DrillDown)
                    ' Protection is checked again after the queries, since the workbook can change
                    ' while they run.
                    If lWorkbook.ProtectStructure Or lWorkbook.ProtectWindows Then
                        XDIFMsgBox.ShowMsg("Workbook is currently protected. To insert a drilldown please ensure the workbook does not have protection enabled.")
                    Else
                        ' Work goes ahead only when SetToManual returns True.
                        If lStateManager.SetToManual() Then
                            lFirstDataDrilldown.ObjectType = XDIFObjectType.Drilldown
                            Dim sheetFormat = lDrilldown.SheetName
                            ' InsertSheet returns the name actually given to the new sheet, and
                            ' that name is what the definition is saved under.
                            sheetFormat = ExcelSheetManager.InsertSheet(lWorkbook, sheetFormat, Nothing, Nothing, True)
                            lFirstDataDrilldown.SaveDefinition(sheetFormat)
                            lFirstDataDrilldown.Build()
                            ' OnTime with the current time runs FixSheetSelection as its own macro
                            ' after this command has finished.
                            application.OnTime(DateTime.Now, "FixSheetSelection", DateTime.MinValue, True)
                        End If
                    End If
                Catch ex As COMException When ex.ErrorCode = &H800A01A8

                    ' This COM error is logged to the trace as a closed workbook, without a
                    ' message box.
                    Trace.WriteLine("Unable to insert drilldown - Workbook was closed!", "Error")

                Catch ex As Exception
                    XDIFMsgBox.ShowEx(ex)
                Finally
                    lStateManager.RestoreFromManual()
                    application.Cursor = ExcelInterfaces.xlMousePointer.xlDefault
                    lWorkbook.Dispose()
                End Try
            End If
        End Function

        ''' <summary>
        ''' Prompts user for all not found user values which are mappable parameters where a selectionlist is configured.
        ''' </summary>
        ''' <param name="userValues">The user values.</param>
        ''' <param name="parameters">The parameters.</param>
        ''' <param name="xdifObject">The XDIF object.</param>
        ''' <returns>Flag indicating if all required user values are now known</returns>
        Private Shared Function PromptForMissingUserValues(userValues As IList(Of String), parameters As ParameterCollection,
                                                      xdifObject As XDIFObjectBase) As Boolean

            ' The user values list is resized against the parameters first, so that
            ' userValues(lIndex) lines up with parameters(lIndex) in the loop below.
            UserValuesManager.ResizeUserValuesCollection(userValues, parameters, 0)

            ' Integer division centres the selection form on Excel's window; for example Left 100
            ' and Width 1200 give an X of 700.
            Dim lLocationXY As Point = New Point(ExcelWindow.Left() + (ExcelWindow.Width() \ 2),
                                       ExcelWindow.Top() + (ExcelWindow.Height() \ 2))


            For lIndex = 0 To parameters.Count - 1

                Dim lParameter = parameters(lIndex)

                ' Only parameters that are required, still missing a value and backed by a lookup
                ' prompt the user; all others keep whatever value they already have.
                If lParameter.IsRequired AndAlso lParameter.UserValue.IsMissing _
                                                    AndAlso lParameter.Lookup IsNot Nothing Then
                    Dim returnValue = String.Empty

                    If SelectListItem.ShowForm(lParameter, xdifObject, userValues.Cast(Of Object),
                                               returnValue, lLocationXY.X, lLocationXY.Y,
                                                          ExcelWindow.Handle()) = DialogResult.OK Then

                        Dim lNewParameterValue = returnValue
                        ' The chosen value is wrapped in double quotes when the parameter is Text
                        ' or the value is not numeric, unless it is blank, a brace-enclosed array
                        ' or starts with CONCATENATE(. Example: North becomes "North"; 42 stays 42
                        ' for a numeric parameter but becomes "42" for a Text one; {1,2} is left
                        ' as is.
                        If (lParameter.DataType = ExcelInterfaces.DataType.Text _
                                Or Not IsNumeric(lNewParameterValue)) AndAlso Not (String.IsNullOrWhiteSpace(lNewParameterValue) _
                                                            OrElse (lNewParameterValue.StartsWith("{", StringComparison.Ordinal) _
                                                                    And lNewParameterValue.EndsWith("}", StringComparison.Ordinal)) _
                                                            OrElse returnValue.StartsWith("CONCATENATE(")) Then
                            lNewParameterValue = """" & lNewParameterValue & """"
                        End If
                        userValues(lIndex) = lNewParameterValue
                    Else
                        ' A cancelled prompt ends the whole method with False; values filled in by
                        ' earlier prompts stay in userValues.
                        Return False
                    End If

                End If

            Next

            Return True

        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFDrilldown() As Integer

            ' Drills into one drilldown of the active cell's formula: it gathers the arguments,
            ' asks for missing values, runs the query on a background task and then inserts the
            ' result on a new sheet through the macro queue.
            Dim application = ExcelProviders.Application

            Dim lTIndex = 0
            Dim lcommandBarControl = application.CommandBars.ActionControl
            If Not String.IsNullOrWhiteSpace(lcommandBarControl.Parameter) Then lTIndex = CInt(lcommandBarControl.Parameter)

            Dim lCell = application.ActiveCell
            Dim lcellFormula = lCell.FormulaString
            Dim lCellText = String.Empty
            Dim lFunctions As New List(Of [Function])
            ' lDrilldown is one list covering the drilldowns of every function in the formula, and
            ' lTIndex indexes into it; lFunctions keeps the functions in order.
            Dim lDrilldown = RangeHelpers.GetFunctionTextDrilldowns(lcellFormula, lFunctions)
            Dim lHasFunctions = lFunctions.Any

            Dim lIterator = 0
            Dim lTotalDrilldowns = 0
            ' Running totals of drilldown counts find the function that owns index lTIndex.
            ' Example: two functions with 2 and 3 drilldowns and lTIndex 3: after the first, the
            ' total 2 is not above 3; after the second, the total 5 is, so lIterator stops at 1.
            For lIterator = 0 To lFunctions.Count - 1
                lTotalDrilldowns += lFunctions(lIterator).Drilldowns.Count
                If lTIndex < lTotalDrilldowns Then Exit For
            Next

            ' Without functions, or with lTIndex past all their drilldowns, lIterator ends at
            ' lFunctions.Count and lFunction is Nothing, so nothing is drilled into.
            Dim lFunction As [Function] = lFunctions.ElementAtOrDefault(lIterator)

            If lHasFunctions AndAlso lFunction IsNot Nothing AndAlso lFunction.Drilldowns IsNot Nothing _
                    AndAlso lFunction.Drilldowns.Any Then
                Dim lStateManager As New ExcelStateManager
                Try
                    application.Cursor = ExcelInterfaces.xlMousePointer.xlWait
                    ' Here the protection test is inside the Try, so a protected workbook is
                    ' reported by the handler below, which also resets the cursor.
                    Dim lWorkbook As ExcelInterfaces.IWorkbook = application.ActiveWorkbook.Clone
                    If lWorkbook.ProtectStructure Or lWorkbook.ProtectWindows Then
                        Throw New InsightException(ResourceHelper.GetString("Messages\General", "Cannot_Insert_Drilldown_Workbook_Protected"))
                    End If
                    ' User values come from the arguments of the function chosen above, index
                    ' lIterator.
                    Dim lUserValuesList = RangeHelpers.GetUserValuesFromCellText(lcellFormula, lFunctions, lIterator).ToList

                    lUserValuesList = FixUserValueEmbeddedFunctions(application, lUserValuesList).ToList

                    Dim lObjectToUse = lDrilldown.ElementAtOrDefault(lTIndex)
                    ' The function name followed by the current tick count gives each inserted
                    ' drilldown its own object name.
                    lObjectToUse.Name = lFunction.Name & Now.Ticks
                    Dim lArguments As List(Of ExcelInterfaces.IArgument) = application.CreateArgumentCollection(lUserValuesList)
                    ' The connection is resolved for this object and its arguments; it is used
                    ' later for the provider's parameter prefix when the sheet name is formatted.
                    Dim lConnection As Connection = ConnectionManager.GetConnection(lObjectToUse, lArguments)
                    Dim lParameters = New ParameterCollection(lObjectToUse, lObjectToUse.VisibleParameters)
                    ' Loading the arguments into the parameter collection is what lets the prompt
                    ' below see which required values are still missing.
                    lParameters.SetUserValues(lArguments)
                    ' False, a cancelled prompt, skips the insert and only restores the cursor.
                    If PromptForMissingUserValues(lUserValuesList, lParameters, lObjectToUse) Then

                        Dim ldatadrilldown = New DataDrilldown(lCell, lObjectToUse)

                        ldatadrilldown.UserValues = lUserValuesList
                        ldatadrilldown.XDIFObject = lObjectToUse

                        ' TaskScheduler.FromCurrentSynchronizationContext below throws when the
                        ' thread has no synchronization context, so a Windows Forms context is
                        ' installed on Excel's thread first.
                        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                        Dim lTf As New TaskFactory
                        ' The query runs on a pool thread and the method returns without waiting;
                        ' the sheet insert is queued as a macro because it has to run on Excel's
                        ' thread.
                        Dim lTask As Task = lTf.StartNew(Sub()
                                                             ldatadrilldown.ExecuteQuery()
                                                             ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                                             ' Protection is checked once more on Excel's thread,
                                                                                             ' after the query, just before any sheet is
                                                                                             ' inserted.
                                                                                             If lWorkbook.ProtectStructure Or lWorkbook.ProtectWindows Then
                                                                                                 XDIFMsgBox.ShowMsg("Workbook is currently protected. To insert a drilldown please ensure the workbook does not have protection enabled.")
                                                                                                 Return
                                                                                             End If
                                                                                             Try
                                                                                                 If lStateManager.SetToManual() Then
                                                                                                     ldatadrilldown.ObjectType = XDIFObjectType.Drilldown
                                                                                                     Dim sheetFormat = lObjectToUse.SheetName
                                                                                                     ' The sheet name can hold parameter tokens; they are
                                                                                                     ' replaced only when the name contains the
                                                                                                     ' connection provider's parameter prefix.
                                                                                                     If Not String.IsNullOrWhiteSpace(sheetFormat) AndAlso sheetFormat.Contains(lConnection.DataProvider.ParameterPrefix) Then
                                                                                                         sheetFormat = FormatStringManager.ReplaceParameterTokens(sheetFormat, ldatadrilldown.Parameters, lConnection)
                                                                                                     End If
                                                                                                     sheetFormat = ExcelSheetManager.InsertSheet(lWorkbook, sheetFormat, Nothing, Nothing, True)
                                                                                                     ldatadrilldown.SaveDefinition(sheetFormat)
                                                                                                     ldatadrilldown.Build()
                                                                                                 End If
                                                                                             Catch ex As COMException When ex.ErrorCode = &H800A01A8
                                                                                                 Trace.WriteLine("Unable to insert drilldown - Workbook was closed!", "Error")
                                                                                             Catch ex As Exception
                                                                                                 XDIFMsgBox.ShowEx(ex)
                                                                                             Finally
                                                                                                 ' Restore happens only if manual state was actually
                                                                                                 ' entered, and it runs with the manager's
                                                                                                 ' ChangeScreenUpdating flag cleared.
                                                                                                 If lStateManager.IsManual Then
                                                                                                     lStateManager.ChangeScreenUpdating = False
                                                                                                     lStateManager.RestoreFromManual()
                                                                                                 End If
                                                                                                 lWorkbook.Dispose()
                                                                                             End Try
                                                                                         End Sub)
                                                         End Sub)

                        ' Runs only if the query task faults, on the captured Windows Forms
                        ' context: the aggregate is flattened to its first inner exception, and a
                        ' cancellation is not shown.
                        lTask.ContinueWith(Sub(t)

                                               lWorkbook.Dispose()
                                               Dim lException = t.Exception.Flatten().InnerException
                                               If Not TypeOf lException Is OperationCanceledException Then
                                                   XDIFMsgBox.ShowEx(lException)
                                               End If

                                           End Sub, Threading.CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.FromCurrentSynchronizationContext)

                        ' Has no continuation options, so it runs whatever the task's outcome; it
                        ' queues a macro that resets the cursor and schedules FixSheetSelection.
                        lTask.ContinueWith(Sub()
                                               ExcelAsyncUtil.QueueAsMacro(Sub()
                                                                               application.Cursor = ExcelInterfaces.xlMousePointer.xlDefault
                                                                               application.OnTime(DateTime.Now, "FixSheetSelection", DateTime.MinValue, True)
                                                                           End Sub)
                                           End Sub, TaskScheduler.FromCurrentSynchronizationContext)
                    Else

                        application.Cursor = ExcelInterfaces.xlMousePointer.xlDefault

                    End If

                Catch ex As Exception
                    application.Cursor = ExcelInterfaces.xlMousePointer.xlDefault
                    XDIFMsgBox.ShowEx(ex)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Turns each user value taken from a cell's formula into a formula with exactly one
        ''' leading "="; one that mentions a registered function is waited on through
        ''' SleepWhileNA. When no value changes, the same
        ''' userValues object is returned rather than a copy.
        ''' </summary>
        Private Shared Function FixUserValueEmbeddedFunctions(application As ExcelInterfaces.IApplication, userValues As IEnumerable(Of String)) As IEnumerable(Of String)
            Dim lValuesChanged As Boolean = False

            Dim lvaluesList As List(Of String) = userValues.ToList
            For lIndex = 0 To lvaluesList.Count - 1
                Dim lValue = lvaluesList(lIndex)
                ' The match is a case-insensitive substring test against every registered function
                ' name, so any value containing a function's name counts as a call. Example: with
                ' a function named GetRate, GetRate(A1) and ==getrate(A1) both become =GetRate(A1)
                ' and =getrate(A1), since TrimStart strips every leading equals sign.
                If FunctionManager.Functions.Any(Function(f) String_Contains.Contains(lValue, f.Name, StringComparison.OrdinalIgnoreCase)) Then
                    Dim lNewValue = "=" & lValue.TrimStart("="c)
                    ' The rewritten formula is passed to SleepWhileNA before being stored, so the
                    ' value is not used until that helper returns.
                    SleepWhileNA.SleepWhileNA(application, lNewValue)
                    lvaluesList(lIndex) = lNewValue
                    lValuesChanged = True
                ElseIf Not String.IsNullOrEmpty(lValue) AndAlso Not lValue.StartsWith("=") Then
                    ' Any other value is formula text as well (a quoted text, a number, a
                    ' reference), kept as a formula as an object's saved values are.
                    lvaluesList(lIndex) = "=" & lValue
                    lValuesChanged = True
                End If
            Next

            ' A copy is always made by ToList, but it is returned only when at least one value was
            ' rewritten.
            If lValuesChanged Then userValues = lvaluesList

            Return userValues

        End Function

        ''' <summary>
        ''' Deletes every worksheet of the active workbook that carries a drilldown name, once the
        ''' user confirms.
        ''' </summary>
        Public Shared Sub DeleteDrillDown_Command()

            ' The readiness and protection checks run before the prompt; either failure is shown
            ' and the command ends without asking.
            Try
                SharedCallbacks.CheckExcelIsReady()
                If ExcelProviders.Application.ActiveWorkbook.ProtectWindows _
                        OrElse ExcelProviders.Application.ActiveWorkbook.ProtectStructure Then
                    Throw New InsightException(ResourceHelper.GetString("Messages\General", "Cannot_Delete_Drilldown_Workbook_Protected"))
                End If
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
                Exit Sub
            End Try


            ' prompt the user if they are sure
            Dim lResults = MessageBox.Show(ResourceHelper.GetString("Messages\General", "Confirm_Delete_Drilldown"),
                                    AppSettingshelpers.ProductName.ToString(),
                                    MessageBoxButtons.OKCancel,
                                    MessageBoxIcon.Information)

            If lResults = DialogResult.OK Then

                ' delete the drill down
                Dim lStateManager As New ExcelStateManager

                Try

                    ' The matching sheets are collected first and deleted in a second pass, so the
                    ' workbook's Worksheets collection is not changed while it is being
                    ' enumerated.
                    Dim sheetList As List(Of ExcelInterfaces.IWorksheet) = New List(Of ExcelInterfaces.IWorksheet)()

                    For Each ws In ExcelProviders.Application.ActiveWorkbook.Worksheets
                        If NameManager.ContainsDrilldownName(ws) Then
                            sheetList.Add(ws)
                        End If
                    Next

                    lStateManager.SetToManual()

                    For Each lWorksheet In sheetList
                        lWorksheet.Delete()
                    Next

                    ' The selection fix is scheduled only when at least one sheet was deleted.
                    If sheetList.Any Then ExcelProviders.Application.OnTime(DateTime.Now, "FixSheetSelection", DateTime.MinValue, True)


                Catch ex As Exception
                    XDIFMsgBox.ShowEx(ex)

                Finally
                    lStateManager.RestoreFromManual()

                End Try
            End If

        End Sub

        ''' <summary>
        ''' Inserts a function into the active cell
        ''' </summary>
        ''' <param name="functionName">Name of the function.</param>
        ''' <remarks>
        ''' If the user cancels the insert function dialog then the formula is restored
        ''' </remarks>
        ''' <summary>
        ''' Asks which configured visualisation to insert, and inserts it at the active cell.
        ''' </summary>
        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFInsertVisualisation() As Object
            ' Only OK with an object actually selected leads to an insert; errors raised by the
            ' insert are shown by XDIFInsertVisualisationByName itself, and this handler covers
            ' the dialog and readiness check.
            Try
                SharedCallbacks.CheckExcelIsReady()
                Using selectSource As New SelectSourceObject With {.ObjectType = XDIFObjectType.Visualisation}
                    If selectSource.ShowDialog(ExcelWindow.GetWin32Window) = DialogResult.OK AndAlso selectSource.SelectedObject IsNot Nothing Then
                        XDIFInsertVisualisationByName(selectSource.SelectedObject.Name)
                    End If
                End Using
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Inserts the configured visualisation of that name at the active cell.
        ''' </summary>
        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFInsertVisualisationByName(visualisationName As String) As Object
            ' The state manager is created before any work; its RestoreState is called only on
            ' failure.
            Dim stateManager As New ExcelStateManager()
            Try
                SharedCallbacks.CheckExcelIsReady()
                ' A name with no configured visualisation raises an InsightException, which the
                ' handler then wraps in a second one naming the visualisation.
                Dim visualisation = VisualisationManager.Visualisations(visualisationName)
                If visualisation Is Nothing Then
                    Throw New InsightException(String.Format("The visualisation '{0}' is not configured.", visualisationName))
                End If
                Dim dataVisualisation As New DataVisualisation(ExcelProviders.Application.ActiveCell, visualisation)
                ' The control's macros find the object by its unique id, through the names saved here.
                dataVisualisation.SaveDefinition()
                dataVisualisation.Build()
            Catch ex As Exception
                XDIFMsgBox.ShowEx(New InsightException(String.Format("Unable to insert visualisation '{0}'.", visualisationName), ex))
                stateManager.RestoreState()
            End Try
            Return Nothing
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFInsertFunction(Optional functionName As String = "") As Object

            ' RestoreState runs in Finally on every path, after the formula has been kept or put
            ' back.
            Dim stateManager = New ExcelStateManager()

            Try
                ' Events are switched off while the placeholder formula is written, so event
                ' handlers do not react to it, and switched back on before the wizard opens.
                ExcelProviders.Application.EnableEvents = False
                Dim cell = ExcelProviders.Application.ActiveCell
                Dim existingFormula = cell.Formula2
                ' The cell gets an empty call to the function so that the function wizard opens on
                ' it. Example: functionName GetValue over a cell holding =A1 writes =GetValue().
                cell.Formula2 = "=" & functionName & "()"
                ExcelProviders.Application.EnableEvents = True

                ' The built-in function wizard is shown with all 30 optional arguments as Nothing;
                ' its Boolean result says whether the user confirmed.
                Dim result As Boolean = ExcelProviders.Application _
                    .Dialogs(ExcelInterfaces.xlBuiltInDialog.xlDialogFunctionWizard) _
                    .Show(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                          Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                          Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                stateManager.SetToManual()

                If result Then
                    ' On confirm the formula is written back to itself, entering once more what
                    ' the wizard left in the cell.
                    cell.Formula2 = cell.Formula2
                Else
                    ' On cancel the formula saved before the placeholder is restored, =A1 in the
                    ' example above.
                    cell.Formula2 = existingFormula.ToString
                End If

            Catch ex As Exception
                ' A protected sheet gets a specific message; otherwise readiness is checked again,
                ' so a not-ready Excel shows that reason instead of the generic insert failure.
                If ExcelProviders.Application.ActiveSheet.ProtectContents = True Then
                    XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\General", "Cell_Protected"), ex)
                Else
                    Try
                        SharedCallbacks.CheckExcelIsReady()
                        ex = New InsightException(ResourceHelper.GetString("Messages\General", "Insert_Formula_Failed"), ex)
                    Catch exc As Exception
                        ex = exc
                    End Try

                    XDIFMsgBox.ShowEx(ex)
                End If

            Finally
                stateManager.RestoreState()

            End Try
            Return Nothing
        End Function

#End Region

#Region "List Functions"

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditColumnsActiveList() As Object

            Dim lCancelled As Boolean
            Dim lActiveCell As ExcelInterfaces.IRange = ExcelProviders.Application.ActiveCell
            Try
                ' Same pattern as the pivot column edit, casting the active cell's object to
                ' DataList.
                lCancelled = ListAndTableFunctions.UpdateListColumns(CType(RangeHelpers.GetDataObject(lActiveCell), DataList))
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            Finally
                If Not lCancelled Then lActiveCell.Select()
            End Try

            Return Nothing
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditOptionsActiveList() As Object

            Dim lCancelled As Boolean
            Dim lActiveCell As ExcelInterfaces.IRange = ExcelProviders.Application.ActiveCell
            Try
                ' UpdateOptions takes the data object without a cast, so it serves whatever kind
                ' of object sits under the active cell.
                lCancelled = ListAndTableFunctions.UpdateOptions(RangeHelpers.GetDataObject(lActiveCell))
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            Finally
                If Not lCancelled Then lActiveCell.Select()
            End Try

            Return Nothing
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditActiveList() As Object

            Dim lActiveCell = ExcelProviders.Application.ActiveCell
            Try
                ' DirectCast throws when the object under the cell is not a DataList, and the
                ' handler shows that error.
                Dim lList = DirectCast(RangeHelpers.GetDataObject(lActiveCell), DataList)

                Dim oRg = NameManager.GetDestinationRange(lList.UniqueId, ExcelProviders.Application)
                oRg.Select()
                lActiveCell.Activate()

                ' As in the pivot edit, the whole list area is selected with the original cell
                ' active, and only a "Cancel" result reselects that cell.
                ListAndTableFunctions.UpdateList(lList, ExcelProviders.Application, Sub(result As String)
                                                                                        If result = "Cancel" Then lActiveCell.TrySelect()
                                                                                    End Sub)
                ' A successful edit returns an empty string; an error falls through to Nothing.
                Return ""
            Catch ex As Exception

                XDIFMsgBox.ShowEx(ex)

            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' The list inserts differ only in the object type passed to SharedCallbacks.InsertList.
        ''' </summary>
        Public Shared Sub InsertVerticalList_Command()

            SharedCallbacks.InsertList(XDIFObjectType.VerticalList)

        End Sub

        Public Shared Sub InsertHorizontalList_Command()

            SharedCallbacks.InsertList(XDIFObjectType.HorizontalList)

        End Sub

        Public Shared Sub InsertValidationList_Command()

            SharedCallbacks.InsertList(XDIFObjectType.ValidationList)

        End Sub

#End Region

#Region "Cache Functions"

        Public Shared Sub ClearCache()
            ' Clears the memory cache and resets the data engine, then re-adds the
            ' configuration-files entry so the cache still lists the loaded configuration files.
            MemoryCache.Instance.Clear()
            Globals.DataEngine.Reset()

            Dim lFilesList = ConfigurationManager.Instance.LoadedFilePathStrings
            ' One Text data type per file path keeps the types list as long as the values list;
            ' three loaded files give three Text entries.
            Dim lTypeList As IList(Of ExcelInterfaces.DataType) = lFilesList.Select(Function(item) ExcelInterfaces.DataType.Text).ToList

            MemoryCache.Instance.AddItem("Configuration Files",
                                         lFilesList,
                                         lTypeList,
                                         ConfigurationManager.Instance.GetLoadedFilesMetadata,
                                         False)

            ' Error flags and performance figures are reset as well, so a cleared cache also
            ' starts with no remembered failures.
            FunctionManager.ClearErrorFlags()
            ConnectionManager.ClearErrorFlags()
            FunctionPerformance.Reset()
        End Sub

        ''' <summary>
        ''' Clear cache command
        ''' </summary>
        ''' <remarks>
        ''' !!!! If you change this please ensure MenuItemOKToRun is also up to date
        ''' </remarks>
        Public Shared Sub XDIFMenuClearCache()

            ' Only OK clears; cancelling or closing the box leaves the cache as it is.
            If MessageBox.Show(
                    ResourceHelper.GetString("Messages\General", "Clear_Cache"),
                    AppSettingshelpers.ProductName,
                    MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Information) = _
                                    DialogResult.OK Then

                ClearCache()

            End If

        End Sub

#End Region

#Region "Cancel Refresh"

        ''' <summary>
        ''' A response to the cancel refresh menu command
        ''' </summary>
        Public Shared Sub XDIFMenuCancelRefresh()
            If MessageBox.Show(ResourceHelper.GetString("Messages\General", "Cancel_Refresh"),
                    AppSettingshelpers.ProductName,
                    MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Information) = DialogResult.OK Then
                ' This only requests cancellation; while it is pending PreRefresh refuses new
                ' refreshes with an OperationCanceledException.
                Globals.DataEngine.Cancel()
            End If
        End Sub

#End Region

#Region "Refresh Methods"

        ''' <summary>
        ''' The refresh workbook command implementation 
        ''' </summary>
        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFRefreshActiveWorkbook(Optional showRefresh As Boolean = True) As Object

            Try
                ' A new COM application wrapper is created around Excel and released by Using;
                ' with no workbook open a message is shown instead of refreshing.
                Using lComApplication As New Insight.ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application)
                    If lComApplication.Workbooks.Count > 0 Then
                        RefreshWorkbookOnConfirmation(lComApplication.ActiveWorkbook, showRefresh)
                    Else
                        XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "No_Workbook_Open"))
                    End If
                End Using
            Catch ex As AccessViolationException
                ' An AccessViolationException marks the add-in as needing a restart, force-hides
                ' the wait window and shows the fatal-error text; every other exception just hides
                ' the window and is shown.
                InsightAddIn.NeedsRestart = True
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(New InsightException(String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Fatal_Error"),
                                                                    AppSettingshelpers.ProductName), ex))

            Catch ex As Exception
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(ex)

            End Try

            Return Nothing

        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFRefreshActiveWorksheet(Optional showRefresh As Boolean = True) As Object
            Try
                Dim lWorksheet As ExcelInterfaces.IWorksheet

                lWorksheet = ExcelProviders.Application.ActiveSheet

                ' The active sheet goes through the same confirmation path as a selection, as a
                ' one-element array.
                RefreshWorksheetsOnConfirmation({lWorksheet}, showRefresh)


            Catch ex As AccessViolationException
                InsightAddIn.NeedsRestart = True
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(New InsightException(
                    String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Fatal_Error"),
                                  AppSettingshelpers.ProductName), ex))

            Catch ex As Exception
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(ex)

            End Try
            Return Nothing

        End Function

        ''' <summary>
        ''' The RefreshCell command implementation
        ''' </summary>
        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFRefreshObject() As Object
            ' Tracks whether the semaphore was taken, so Finally only releases what was acquired.
            Dim lHasSemaphore As Boolean
            Try
                Using comApplication As New ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application, False)
                    ' The selection is read through ThreadUtil.Invoke; a non-range selection
                    ' returns at once, and Finally still calls PleaseWait.Hide.
                    Dim lSelection = ThreadUtil.Invoke(Function() comApplication.Selection)
                    Dim lRange = TryCast(lSelection, ExcelInterfaces.IRange)
                    If lRange Is Nothing Then Return Nothing
                    ' This refresh asks no question; it checks readiness, clears the previous
                    ' run's flags and shows the wait window before refreshing.
                    SharedCallbacks.CheckExcelIsReady()
                    PreRefresh()
                    PleaseWait.Show()
                    ' The semaphore is held for the whole RefreshRange call and released in
                    ' Finally (when it was taken: a refresh refused before, e.g. while a cancel is
                    ' pending, has none to give back).
                    lHasSemaphore = ExcelHandlers.semaphore.WaitOne()
                    ' The range is refreshed with the two flags False and True.
                    RefreshHelpers.RefreshRange(lRange, False, True)
                End Using
            Catch ex As AccessViolationException
                InsightAddIn.NeedsRestart = True
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(New InsightException(
                    String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Fatal_Error"),
                                  AppSettingshelpers.ProductName), ex))

            Catch ex As Exception
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(ex)

            Finally
                PleaseWait.Hide()
                If lHasSemaphore Then ExcelHandlers.semaphore.Release()
            End Try

            Return Nothing
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFRefreshRange(ByVal showRefresh As Boolean) As Object
            Try
                SharedCallbacks.CheckExcelIsReady()
                Using lComApplication As New Insight.ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application)
                    Dim lRange As ExcelInterfaces.IRange = TryCast(lComApplication.Selection, ExcelInterfaces.IRange)
                    Dim lConfirm As DialogResult = DialogResult.OK
                    If showRefresh Then
                        ' The prompt gains the invalid-object warning when the selection's
                        ' workbook contains an object without a source.
                        Dim lPrompt = "This will refresh the selected cell(s)."
                        If lRange IsNot Nothing AndAlso NameManager.ContainsNullSourceObject(lRange.Worksheet.Parent) Then
                            lPrompt = lPrompt & vbCrLf & vbCrLf &
                                ResourceHelper.GetString("Messages\ListsAndTables", "Workbook_Contains_Invalid_Object")
                        End If
                        ' The checkbox starts from the current RefreshHelpers.RefreshLockedCells
                        ' value, so the user's last choice is offered again.
                        lConfirm = MessageBoxCheckBox.Show(lPrompt, "Include locked formulas", MessageBoxCheckBoxType.YesNo,
                                                           ExcelWindow.GetWin32Window, True, RefreshHelpers.RefreshLockedCells)
                    End If
                    ' OK (no question asked) and Yes both continue; No or closing the box stops,
                    ' and so does a selection that is not a range.
                    If (lConfirm = DialogResult.OK OrElse lConfirm = DialogResult.Yes) AndAlso lRange IsNot Nothing Then
                        PreRefresh()
                        PleaseWait.Show()
                        ' The checkbox state is stored in the shared RefreshHelpers setting; when
                        ' no question was asked, the state left by the last MessageBoxCheckBox
                        ' dialog is stored.
                        RefreshHelpers.RefreshLockedCells = MessageBoxCheckBox.CheckBoxChecked
                        RefreshHelpers.RefreshRange(lRange)
                    End If
                End Using
            Catch ex As AccessViolationException
                InsightAddIn.NeedsRestart = True
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(New InsightException(
                    String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Fatal_Error"),
                                  AppSettingshelpers.ProductName), ex))
            Catch ex As Exception
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(ex)
            Finally
                ' Finally hides the wait window on every path, including the early exits where it
                ' was never shown.
                PleaseWait.Hide()
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Updates the selected worksheets
        ''' </summary>
        ''' <param name="showRefresh">Flag indicating if the user should be warned about refresh</param>
        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFRefreshSelectedWorksheets(Optional showRefresh As Boolean = True) As Object
            Try
                ' The worksheets selected in the active window are refreshed after the same
                ' confirmation used for a single sheet.
                RefreshWorksheetsOnConfirmation(ExcelProviders.Application.ActiveWindow.SelectedSheets, showRefresh)
            Catch ex As AccessViolationException
                InsightAddIn.NeedsRestart = True
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(New InsightException(
                    String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Fatal_Error"),
                                  AppSettingshelpers.ProductName), ex))

            Catch ex As Exception
                PleaseWait.Hide(True)
                XDIFMsgBox.ShowEx(ex)

            End Try

            Return Nothing

        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFResetObject() As Object

            ListAndTableFunctions.ResetObject()

            Return Nothing
        End Function

        ''' <summary>
        ''' Refreshes the workbook on confirmation.
        ''' </summary>
        ''' <param name="workbook">The workbook.</param>
        ''' <param name="showRefresh">if set to <c>true</c> [show refresh].</param>
        Friend Shared Sub RefreshWorkbookOnConfirmation(workbook As ExcelInterfaces.IWorkbook,
                                                        Optional showRefresh As Boolean = True)
            ' Readiness is checked before the question, so a busy Excel fails before any prompt
            ' appears.
            SharedCallbacks.CheckExcelIsReady()
            Dim lConfirm As DialogResult = DialogResult.OK
            If showRefresh Then
                Dim lPrompt = "This will refresh the current workbook."
                If NameManager.ContainsNullSourceObject(workbook) Then
                    lPrompt = lPrompt & vbCrLf & vbCrLf &
                        ResourceHelper.GetString("Messages\ListsAndTables", "Workbook_Contains_Invalid_Object")
                End If
                lConfirm = MessageBoxCheckBox.Show(lPrompt, "Include locked formulas", MessageBoxCheckBoxType.YesNo,
                                                   ExcelWindow.GetWin32Window, True, RefreshHelpers.RefreshLockedCells)
            End If
            ' The question is asked Yes/No; no question is an OK.
            If lConfirm = DialogResult.OK OrElse lConfirm = DialogResult.Yes Then
                ' Every worksheet of the workbook is refreshed, with the checkbox choice deciding
                ' whether locked formulas are included.
                RefreshWorksheets(workbook.Worksheets, MessageBoxCheckBox.CheckBoxChecked)
            End If
        End Sub

        ''' <summary>
        ''' Refreshes the worksheets on confirmation.
        ''' </summary>
        ''' <param name="worksheets">The worksheets.</param>
        ''' <param name="showRefresh">if set to <c>true</c> [show refresh].</param>
        Friend Shared Sub RefreshWorksheetsOnConfirmation(worksheets As IEnumerable(Of ExcelInterfaces.IWorksheet),
                                                          Optional showRefresh As Boolean = True)
            SharedCallbacks.CheckExcelIsReady()

            Dim lConfirm As DialogResult = DialogResult.OK
            If showRefresh Then
                Dim lPrompt = "This will refresh the selected sheet(s)."
                ' An empty sheet list skips the invalid-object check; otherwise the first sheet's
                ' parent workbook is the one tested.
                If worksheets.Count > 0 AndAlso NameManager.ContainsNullSourceObject(worksheets.First.Parent) Then
                    lPrompt = lPrompt & vbCrLf & vbCrLf &
                        ResourceHelper.GetString("Messages\ListsAndTables", "Workbook_Contains_Invalid_Object")
                End If
                lConfirm = MessageBoxCheckBox.Show(lPrompt, "Include locked formulas", MessageBoxCheckBoxType.YesNo,
                                                   ExcelWindow.GetWin32Window, True, RefreshHelpers.RefreshLockedCells)
            End If
            ' The question is asked Yes/No; no question is an OK.
            If lConfirm = DialogResult.OK OrElse lConfirm = DialogResult.Yes Then
                RefreshWorksheets(worksheets, MessageBoxCheckBox.CheckBoxChecked)
            End If
        End Sub

        ''' <summary>
        ''' Asks for confirmation only when the selection reaches outside the destination range it
        ''' belongs to. Example: destination B2:F20 with selection C5:D10 lies wholly inside, so
        ''' there is no prompt; selection A1:C3 starts at column 1, left of column 2, so the prompt
        ''' is shown. A selection with no destination name also prompts.
        ''' </summary>
        Friend Shared Sub XDIFRefreshRange()
            Dim lShowRefresh As Boolean = True
            Using lComApplication As New Insight.ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application)

                Dim lRange As ExcelInterfaces.IRange = TryCast(lComApplication.Selection, ExcelInterfaces.IRange)
                If lRange IsNot Nothing Then
                    Dim lDestinationName = DestinationRangeHelpers.GetDestinationRangeName(lRange)
                    If lDestinationName IsNot Nothing Then
                        Dim lDestinationRange = lDestinationName.RefersToRange
                        lShowRefresh = (lRange.ColumnFirst < lDestinationRange.ColumnFirst OrElse lRange.ColumnLast > lDestinationRange.ColumnLast OrElse lRange.RowFirst < lDestinationRange.RowFirst OrElse lRange.RowLast > lDestinationRange.RowLast)
                    End If
                End If
            End Using
            ' The COM wrapper used to inspect the selection is released first; the refresh then
            ' creates its own.
            XDIFRefreshRange(lShowRefresh)
        End Sub


        Private Shared Sub PreRefresh()
            ' A pending cancellation stops a new refresh at once, with an
            ' OperationCanceledException that the callers' general handlers show.
            If Globals.DataEngine.IsCancellationRequested Then Throw New OperationCanceledException(ResourceHelper.GetString("Messages\Refresh", "Cancellation_In_Progress"))
            'For UI refresh
            Threading.Thread.Sleep(0)
            ' Sleep(0) yields the thread and DoEvents processes pending window messages, so the
            ' screen catches up before the long refresh starts.
            Application.DoEvents()

            ' Error flags and performance counters from earlier runs are cleared, so this refresh
            ' starts from an empty record.
            FunctionManager.ClearErrorFlags()
            ConnectionManager.ClearErrorFlags()
            FunctionPerformance.Reset()
        End Sub

        ''' <summary>
        ''' Refreshes the workbook, default is to ignore the locked cells
        ''' </summary>
        Private Shared Sub RefreshWorksheets(worksheets As IEnumerable(Of ExcelInterfaces.IWorksheet),
                                             refreshLockedCells As Boolean)
            If worksheets Is Nothing Then Throw New ArgumentNullException("worksheets")

            PreRefresh()
            PleaseWait.Show()
            ' The calculation mode is read before SetToManual, so RefreshHelpers receives the mode
            ' Excel had before this refresh changed anything.
            Dim lCalcMode = ExcelProviders.Application.Calculation
            Dim lExcelStateManager As New ExcelStateManager()
            lExcelStateManager.SetToManual()
            RefreshTracker.BeginRefreshTracking()
            ' The selected sheets and active sheet are saved so Finally can put the user's
            ' selection back.
            Dim lSelectedSheets As ExcelInterfaces.IWorksheets = ExcelProviders.Application.ActiveWindow.SelectedSheets
            Dim lActiveWorksheet As ExcelInterfaces.IWorksheet = ExcelProviders.Application.ActiveSheet

            Try

                ' Selecting the active sheet with replace leaves it as the only selected sheet, so
                ' the refresh does not run with several sheets grouped.
                lActiveWorksheet.Select(True)
                RefreshHelpers.RefreshLockedCells = refreshLockedCells
                RefreshHelpers.RefreshWorksheets(worksheets, lCalcMode)

                For Each lWorksheet As ExcelInterfaces.IWorksheet In worksheets
                    ' AndAlso binds tighter than OrElse: a sheet is suppressed when it has a
                    ' suppression range set to suppress on refresh, or when ApplySuppressNeeded
                    ' reports it by name.
                    If NameManager.GetZeroSuppresion(lWorksheet) IsNot Nothing AndAlso NameManager.GetZeroSuppressionOnRefresh(lWorksheet) OrElse SuppressionHelpers.ApplySuppressNeeded(lWorksheet.Name) Then
                        AsyncSuppressionHelpers.SuppressRangeAsync(lWorksheet)
                    End If
                Next
            Finally
                ' The active sheet is reactivated and the saved selection added back with replace
                ' off; then manual state ends, tracking stops and the wait window closes.
                lActiveWorksheet.Activate()
                lSelectedSheets.Select(False)
                lExcelStateManager.RestoreFromManual()
                RefreshTracker.EndRefreshTracking()
                PleaseWait.Hide()

            End Try
        End Sub
#End Region

#Region "Table Functions"

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFInsertTableByName(objectName As String) As Object
            ' The by-name table macro delegates to the shared insert helper with the Table object
            ' type.
            Return InsertTableByName(objectName, XDIFObjectType.Table)
        End Function

        Public Shared Sub InsertTable_Command()

            SharedCallbacks.InsertTable()

        End Sub

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditActiveTable() As String

            Dim lActiveCell = ExcelProviders.Application.ActiveCell
            Try
                ' DirectCast throws if the object under the cell is not a DataTable; the error is
                ' shown and Nothing returned.
                Dim lTable = DirectCast(RangeHelpers.GetDataObject(lActiveCell), DataTable)
                'Per defect 146281, attempt to select the whole table before editing the table
                Dim oRg = NameManager.GetDestinationRange(lTable.UniqueId, ExcelProviders.Application)
                oRg.Select()
                lActiveCell.Activate()

                ' The result string from UpdateTable is returned to Excel; a "Cancel" result
                ' reselects the original cell with Select.
                Return ListAndTableFunctions.UpdateTable(lTable, Sub(result As String)
                                                                     If result = "Cancel" Then lActiveCell.Select()
                                                                 End Sub)
            Catch ex As Exception

                XDIFMsgBox.ShowEx(ex)

            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Inserts the table by name.
        ''' </summary>
        ''' <param name="objectName">Name of the table.</param>
        ''' <param name="objectType">Type of the table.</param>
        ''' <returns>Empty string or #N/A depending on the retrieved table definition</returns>
        Private Shared Function InsertTableByName(objectName As String, objectType As XDIFObjectType) As Object

            Dim lInitialText As String = ""
            Dim lExcelStateManager As New ExcelStateManager
            Try

                Dim lCell = ExcelProviders.Application.ActiveCell
                ' The table definition is found by name in TableManager, and the text InsertTable
                ' returns for the cell is passed back to the caller.
                lInitialText = ListAndTableFunctions.InsertTable(
                                New DataTable(lCell, TableManager.Tables(objectName)),
                                True)

            Catch ex As Exception
                ' On failure the error is shown, the state manager's RestoreState is called, and
                ' the empty initial text is returned.
                XDIFMsgBox.ShowEx(New InsightException(ResourceHelper.GetString("Messages\ListsAndTables",
                                                                                 "Error_Inserting_Table"), ex), 2)
                lExcelStateManager.RestoreState()
            End Try

            Return lInitialText

        End Function

#End Region

#Region "Validation List Functions"

        Public Shared Sub XDIFMenuApplyValidationList()
            Debugger.Break()
        End Sub

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuSelectValidationValue() As String
            Return ListAndTableFunctions.ShowValidationList()
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuSelectValidationSize() As String

            ' Lets the user pick a new range for the validation list under the active cell; cells
            ' that are not validation lists do nothing.
            Dim ltariRange As ExcelInterfaces.IRange = ExcelProviders.Application.ActiveCell

            If RangeHelpers.IsValidationList(ltariRange) Then

                Dim lNameManager As New NameManager(ltariRange)
                Dim lValidation As DataValidation = CType(lNameManager.GetDataObject, DataValidation)

                ' The input box starts with the list's current destination as an absolute A1
                ' address; a cancelled input box returns Nothing and nothing changes.
                Dim newRange = RangeInputBox.RangeInputBox(ExcelProviders.Application, ResourceHelper.GetString("InsightStrings", "Select_A_Range"),
                                                           lValidation.DestinationRange.Address(True, True, ExcelInterfaces.xlReferenceStyle.xlA1, False), True, "Select_Range_Current_Sheet")

                If newRange IsNot Nothing Then

                    Using lExcelStateManager As New ExcelStateManager

                        Try
                            lExcelStateManager.SetToManual()
                            ' The new range is applied, the argument values are reloaded from the
                            ' workbook's names and the object is updated with them, all inside
                            ' manual state.
                            lValidation.NewRange(newRange)

                            Dim lDialogValues As New ArgumentsDialogValues(lValidation.XDIFObject)
                            lDialogValues.LoadFromWorkBook(lNameManager)

                            ListAndTableFunctions.UpdateObject(lValidation, lDialogValues)

                            ' State is restored before the new destination is selected, and Using
                            ' also disposes the manager afterwards.
                            lExcelStateManager.RestoreFromManual()

                            ' The resized range is selected only when the refresh reported no
                            ' errors.
                            If Not lValidation.RefreshErrorsoccurred Then lValidation.DestinationRange.Select()

                        Catch ex As InsightException
                            XDIFMsgBox.ShowEx(ex)
                        Catch ex As Exception
                            XDIFMsgBox.ShowMsg("Unable to resize list", ex)
                        End Try

                    End Using
                End If
            End If

            Return Nothing

        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditValidationList() As String

            Dim lResult As String = ""

            Try
                ' Errors are shown and an empty string is returned in their place.
                lResult = ListAndTableFunctions.UpdateValidationList()
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            End Try

            Return lResult

        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuShowValidationList() As String
            Return ListAndTableFunctions.ShowValidationList()
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditColumnsActiveValidationList() As Object

            Dim lCancelled As Boolean
            Dim lActiveCell As ExcelInterfaces.IRange = ExcelProviders.Application.ActiveCell
            Try
                ' Same column-edit pattern as the pivot and list variants, casting to
                ' DataValidation.
                lCancelled = ListAndTableFunctions.UpdateListColumns(CType(RangeHelpers.GetDataObject(lActiveCell), DataValidation))
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            Finally
                If Not lCancelled Then lActiveCell.Select()
            End Try

            Return Nothing
        End Function

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFMenuEditOptionsActiveValidationList() As Object

            Dim lActiveCell As ExcelInterfaces.IRange = ExcelProviders.Application.ActiveCell
            Try
                ListAndTableFunctions.UpdateOptions(CType(RangeHelpers.GetDataObject(lActiveCell), DataValidation))
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            Finally
                'DO NOT SELECT THE ACTIVE CELL
            End Try

            Return Nothing
        End Function

#End Region

#Region "Suppression Functions"

        ''' <summary>
        ''' Handles the click event of the DefineSuppression control to show the zero suppression form
        ''' </summary>
        Public Shared Sub DefineSuppression_Command()
            Try
                SharedCallbacks.CheckExcelIsReady()
                ' The controller owns the zero suppression form; any error from the readiness
                ' check or the form is shown.
                Dim zSC As New ZeroSuppressionController
                zSC.ShowForm()
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Handles the click event of the Suppress control to suppress the zero values in the suppressed zero range
        ''' </summary>
        Public Shared Sub Suppress_Command()
            ' There is no catch here, so the InsightExceptions below leave this method once
            ' Finally has restored Excel's state.
            Dim lExcelStateManager As New ExcelStateManager()
            Try
                lExcelStateManager.SetToManual()
                ' The suppression range and the exclusion range are read through
                ' ThreadUtil.Invoke.
                Dim lZeroRange = ThreadUtil.Invoke(Function() NameManager.GetZeroSuppresion(ExcelProviders.Application))
                If lZeroRange Is Nothing Then Throw New InsightException(ResourceHelper.GetString("Messages\Suppression", "No_Suppression_Range"))
                Dim lNAOnly = ThreadUtil.Invoke(Function() NameManager.GetExcludeZeroSuppression(ExcelProviders.Application))
                If lNAOnly IsNot Nothing Then
                    ' Cells in the exclusion range are taken out; if that leaves nothing, the
                    ' command ends without suppressing.
                    lZeroRange = lZeroRange.Subtract(lNAOnly)
                End If
                If lZeroRange IsNot Nothing Then
                    ' A range still holding #N/A values is refused before any name or format
                    ' changes.
                    If lZeroRange.ContainsValue(ExcelInterfaces.xlError.xlErrNA, True, True) Then
                        Throw New InsightException(ResourceHelper.GetString("Messages\Suppression", "Cannot_Suppress_NA"))
                    End If
                    ' A "SuppressPressed" name set to True is added to the active sheet's names,
                    ' visible according to DataObject.ForceShowNames.
                    ExcelProviders.Application.ActiveSheet.Names.Add("SuppressPressed", True, DataObject.ForceShowNames,
                                                                     Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    ' Unsuppressing before suppressing makes each press start from an unsuppressed
                    ' range.
                    lZeroRange.UnsuppressZeros()
                    lZeroRange.SuppressZeros()
                End If
            Finally
                lExcelStateManager.RestoreFromManual()
            End Try
        End Sub

        ''' <summary>
        ''' Clicked the Unsuppress button
        ''' </summary>
        Public Shared Sub UnSuppress_Command()
            If ExcelProviders.Application.Workbooks.Count > 0 Then
                Try
                    SharedCallbacks.CheckExcelIsReady()
                Catch ex As Exception
                    XDIFMsgBox.ShowEx(ex)
                    Exit Sub
                End Try

                Dim lExcelStateManager As New ExcelStateManager
                Try
                    lExcelStateManager.SetToManual()
                    ' Here "SuppressPressed" is written as False among the active workbook's names
                    ' before every suppression is removed.
                    ExcelProviders.Application.ActiveWorkbook.Names.Add("SuppressPressed", False, DataObject.ForceShowNames,
                                                                        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    SuppressionHelpers.Unsuppress(ExcelProviders.Application)
                Finally
                    lExcelStateManager.RestoreFromManual()
                End Try
            Else
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "No_Workbook_Open"))
            End If
        End Sub

#End Region

        ''' <summary>
        ''' The class holds only shared members, and the private constructor stops it being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Sample Menu Commands"

        Public Shared Sub NotAvailable()
            ' Placeholder message for commands not offered in this build's menus.
            MessageBox.Show(ResourceHelper.GetString("Messages\General", "Not_Available"),
                                AppSettingshelpers.ProductName,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
        End Sub

        Public Shared Sub NotImplemented()
            MessageBox.Show(ResourceHelper.GetString("Messages\General", "Not_Implemented"))
        End Sub

        Public Shared Sub ExcelCallBackTest()
        End Sub

#End Region

        ''' <summary>
        ''' Briefly selects another sheet and then the active one, both with replace, so only the
        ''' active sheet stays selected; it runs as a scheduled macro after drilldown sheets are
        ''' inserted or deleted.
        ''' </summary>
        Public Shared Sub FixSheetSelection()
            ExcelProviders.Application.ScreenUpdating = False
            Dim lActiveWorksheet As ExcelInterfaces.IWorksheet = ExcelProviders.Application.ActiveSheet
            ' In a workbook with a single sheet no other sheet is found, and only the reselect of
            ' the active sheet happens.
            For Each lWorksheet In ExcelProviders.Application.ActiveWorkbook.Worksheets
                If lWorksheet.Name <> lActiveWorksheet.Name Then
                    lWorksheet.Select(True)
                    Exit For
                End If
            Next
            lActiveWorksheet.Select(True)
            ' Screen updating is turned back on unconditionally at the end.
            ExcelProviders.Application.ScreenUpdating = True
        End Sub

        <ExcelDna.Integration.ExcelFunction(IsHidden:=True, IsMacroType:=True)> _
        Public Shared Function XDIFContextMenuDeleteObject() As Boolean

            ' delete the selected list
            ListAndTableFunctions.DeleteActiveObject()

            ' True is returned once the delete call returns; exceptions from it are not caught
            ' here.
            Return True

        End Function

    End Class

End Namespace
