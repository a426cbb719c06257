' Ribbon and menu actions for the add-in, all Shared: activation, configuration, the About box,
' automation setup and runs, inserting lists, pivots and tables, and the object manager. Most
' actions first call CheckExcelIsReady. It throws an InsightException when no workbook is usable,
' a restart is pending or Excel rejects a test macro call, so one catch per action reports the
' problem through XDIFMsgBox. Actions that change the workbook create an ExcelStateManager before
' doing anything and call RestoreState after a failure.
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public MustInherit Class SharedCallbacks

    ''' <summary>
    ''' The private constructor together with MustInherit keeps the class from being instantiated,
    ''' so it only holds Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs only when activation has neither happened nor started. The test macro call comes first:
    ''' if Excel refuses it, the busy message is shown and activation is never attempted.
    ''' </summary>
    Friend Shared Sub Activate()
        If Not InsightAddIn.IsActivated AndAlso Not InsightAddIn.IsActivating Then
            Try
                ExcelProviders.Application.Run("ExcelCallBackTest",
                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Catch ex As Exception
                XDIFMsgBox.ShowEx(New InsightException(ExcelStateManager.EXCELBUSYMESSAGE, ex))
                Exit Sub
            End Try


            Try
                InsightAddIn.Activate()
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the feature configuration once, on first use. A load failure is reported as critical,
    ''' and because FeatureManager then stays uninitialized the dialog is skipped.
    ''' </summary>
    Friend Shared Sub Configure()
        If FeatureManager.IsInitialized = False Then
            Try
                ConfigurationManager.Instance.LoadFeatureFile()
                FeatureManager.LoadFromConfigurationManager()

            Catch ex As Exception
                XDIFMsgBox.ShowEx(
                        New InsightException(String.Format("Unable to configure {0}.", AppSettingshelpers.ProductName), ex),
                        2 'Critical
                    )
            End Try
        End If

        If FeatureManager.IsInitialized Then
            Using configDialog = ConfigurationDialog.Instance
                ' Only an OK result reloads connections; Cancel leaves the current configuration
                ' in place.
                If configDialog.ShowDialog(ExcelProviders.Application.NativeWindow()) = DialogResult.OK Then
                    Try
                        ConfigurationManager.Instance.ReloadConnectionFile()
                        ConnectionManager.LoadFromConfigurationManager()

                        ' Clearing the cache drops everything built from the old settings. The
                        ' configuration file entry is then re-added under "Configuration File",
                        ' with the file name as its single parameter. The DataType list is empty,
                        ' since 2 is only its capacity.
                        MemoryCache.Instance.Clear()

                        Dim configurationFile = New System.IO.FileInfo(RegistryManager.ConfigurationFile)
                        MemoryCache.Instance.AddItem("Configuration File", New List(Of Object)(New Object() {configurationFile.Name}), New List(Of DataType)(2), configurationFile, False)

                    Catch ex As Exception
                        XDIFMsgBox.ShowEx(
                            New InsightException(String.Format("Unable to configure {0}.", AppSettingshelpers.ProductName), ex),
                            2 'Critical
                        )
                    End Try
                End If
            End Using
        End If

    End Sub

    Friend Shared Sub ConfigureUser()
    End Sub

    ''' <summary>
    ''' Modal About box owned by Excel's window and disposed after it closes.
    ''' </summary>
    Friend Shared Sub About()
        Using frmabt As New About
        frmabt.ShowDialog(ExcelWindow.GetWin32Window())
        End Using
    End Sub

    ''' <summary>
    ''' Asks for the cells whose values the automation changes (the selection by default), saves
    ''' them as the workbook's automation ranges, and sets up the automation sheet: created when
    ''' missing, with its instructions and one column per cell, headed "Cell 1".."Cell n".
    ''' </summary>
    Friend Shared Sub DefineAutomationRanges()
        ' Created before anything changes so the catch can restore Excel's state.
        Dim excelStateManager As New ExcelStateManager()
        Try
            CheckExcelIsReady()
            Dim application = ExcelProviders.Application
            Dim selection = TryCast(application.Selection, IRange)
            ' Prefills the input box with the selection's absolute A1 address, such as $B$2:$C$3.
            ' The default is empty when the selection is not a range.
            Dim initial = If(selection Is Nothing, "", selection.Address(True, True, XlReferenceStyle.xlA1, False, Nothing))
            Dim target = application.RangeInputBox(ResourceHelper.GetString("InsightStrings", "Select_A_Range"), initial)
            ' Nothing means the user cancelled, and nothing is saved.
            If target Is Nothing Then Exit Sub

            ' Flattens every area into single cells, area by area: $A$1:$B$2,$D$1 yields five
            ' cells, the four of the first area and then D1.
            Dim cells = target.Areas.SelectMany(Function(area) area.Cells.Cast(Of IRange)()).ToList()
            NameManager.SaveAutomationRanges(cells, application)

            ' The sheet active beforehand is reactivated after the automation sheet is created, so
            ' the user stays where they were.
            If AutomationSheetHelper.AutomationSheet Is Nothing Then
                Dim activeSheet = application.ActiveSheet
                AutomationSheetHelper.CreateAutomationSheet()
                AutomationSheetHelper.PopulateAutomationSheetInstructions()
                activeSheet.Activate()
            End If
            ' Headers come from the cells' current values, passed with the cells in the same
            ' order.
            AutomationSheetHelper.PopulateAutomationSheetHeaders(cells.Select(Function(c) c.Value).ToList(), cells)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
            excelStateManager.RestoreState()
        End Try
    End Sub

    ''' <summary>
    ''' Any failure here is only shown; no state is restored.
    ''' </summary>
    Friend Shared Sub AutomationPrint()
        Try
            CheckExcelIsReady()
            PerformAutomation.Show(AutomationType.SendToPrinter)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Friend Shared Sub AutomationSave()
        Try
            CheckExcelIsReady()
            PerformAutomation.Show(AutomationType.Save)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SMTP failures get a critical message; all other errors get a normal one.
    ''' </summary>
    Friend Shared Sub AutomationEmail()
        Try
            CheckExcelIsReady()
            PerformAutomation.Show(AutomationType.SendEmail)
        Catch smtpEx As Net.Mail.SmtpException
            'An Error occurred trying to send the email.
            XDIFMsgBox.ShowEx(
                smtpEx,
                 2 'Critical
            )
            Exit Sub
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Failed checks set hasException and replace insException instead of throwing. That way a
    ''' single exit shows the message and restores state, while cancelling the dialog shows nothing.
    ''' </summary>
    Friend Shared Sub InsertList(listType As XDIFObjectType)
        Dim hasException As Boolean
        Dim excelStateManager As ExcelStateManager = New ExcelStateManager()
        Dim insException As InsightException = New InsightException("Unable to insert list.")

        Try
            Call CheckExcelIsReady()

            ' The automation sheet is recognised by comparing its name with the active sheet's
            ' name.
            If Not AutomationSheetHelper.AutomationSheet Is Nothing AndAlso AutomationSheetHelper.AutomationSheet.Name = ExcelProviders.Application.ActiveSheet.Name Then
                'The active sheet is the automation sheet.
                insException = New InsightException(
                    String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Into_Automation_Sheet"), ResourceHelper.GetString("InsightStrings", "Lists"))
                    )
                hasException = True
            ElseIf Object_In.[In](listType, New Object() {XDIFObjectType.PivotTable, XDIFObjectType.FlattenedPivotTable}) Then
                'Check if the sheet is protected, pivot tables cannot be inserted in a protected sheet.
                If ExcelProviders.Application.ActiveSheet.ProtectContents Then
                    'The active sheet is protected.
                    insException = New InsightException(
                        ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Pivot_Into_Protected_Sheet")
                        )
                    hasException = True
                ElseIf ExcelProviders.Application.ActiveWindow.SelectedSheets.HasAtLeast(2) Then
                    insException = New InsightException(
                        ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Pivot_Group_Edit_Mode")
                        )
                    hasException = True
                End If
            End If

            If Not hasException Then
                ' The selection dialog opens only after every check has passed.
                Using selectSource As SelectSourceObject = New SelectSourceObject()

                selectSource.ObjectType = listType

                If selectSource.ShowDialog = DialogResult.OK Then
                    Dim insertObject As XDIFObjectBase =
                        selectSource.SelectedObject

                    If Not insertObject Is Nothing Then
                        ' From here on the message names the chosen list, so a failure during
                        ' insertion reports which list it was.
                        insException = New InsightException(
                            String.Format("Unable to insert list '{0}'.", insertObject.GetShortDescription()))

                        Dim activeCell As IRange = ExcelProviders.Application.ActiveCell
                        Select Case listType
                            Case XDIFObjectType.List_Validation
                                ListAndTableFunctions.InsertValidationList(insertObject.Name)
                            Case XDIFObjectType.PivotTable, XDIFObjectType.FlattenedPivotTable
                                ' Pivot types get a PivotTable anchored at the active cell.
                                ' Validation lists need only the name, and every other type
                                ' becomes a DataList.
                                ListAndTableFunctions.InsertPivotTable(
                                    New PivotTable(
                                        activeCell,
                                        ListManager.Lists(insertObject.Name),
                                        selectSource.ObjectType
                                        ),
                                    listType
                                )
                            Case Else
                                ListAndTableFunctions.InsertList(
                                    New DataList(
                                        activeCell,
                                        ListManager.Lists(insertObject.Name),
                                        selectSource.ObjectType
                                        )
                                )
                        End Select
                    Else
                        insException = New InsightException("Unable to insert lists: No list was selected.")
                        hasException = True
                    End If
                End If
                End Using
            End If

        Catch ex As Exception
            hasException = True
            ' Keeps the latest context message and attaches the actual error as the inner
            ' exception.
            insException = New InsightException(insException.Message, ex)
        End Try

        If hasException Then
            XDIFMsgBox.ShowEx(insException)
            excelStateManager.RestoreState()
        End If


    End Sub

    ''' <summary>
    ''' Runs the same checks as the dialog overload, but the list is given by name and every check
    ''' throws into the single catch.
    ''' </summary>
    Friend Shared Sub InsertList(listType As XDIFObjectType, listName As String)
        Dim excelStateManager As ExcelStateManager = New ExcelStateManager()
        Dim displayName As String = listName
        Try
            ' Looked up first so error messages show the list's DisplayName. If the lookup itself
            ' fails, the raw listName is shown instead.
            Dim list = ListManager.Lists(listName)
            displayName = list.DisplayName

            Call CheckExcelIsReady()

            If Not AutomationSheetHelper.AutomationSheet Is Nothing Then
                If AutomationSheetHelper.AutomationSheet.Name = ExcelProviders.Application.ActiveSheet.Name Then
                    Throw New Configuration.InsightException(
                        String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Into_Automation_Sheet"), ResourceHelper.GetString("InsightStrings", "Lists"))
                    )
                End If
            End If


            ' Protected sheets and group edit mode block pivot inserts only; other list types skip
            ' both checks.
            If Object_In.[In](listType, New Object() {XDIFObjectType.PivotTable, XDIFObjectType.FlattenedPivotTable}) Then
                If ExcelProviders.Application.ActiveSheet.ProtectContents Then
                    Throw New Configuration.InsightException(
                        ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Pivot_Into_Protected_Sheet")
                    )
                End If

                If ExcelProviders.Application.ActiveWindow.SelectedSheets.HasAtLeast(2) Then
                    Throw New Configuration.InsightException(
                        ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Pivot_Group_Edit_Mode")
                    )
                End If

            End If

            Dim activeCell As IRange = ExcelProviders.Application.ActiveCell
            ' Types outside these cases throw NotSupportedException, which is reported like any
            ' other failure.
            Select Case listType
                Case XDIFObjectType.List_DataList, XDIFObjectType.List_DataTable, XDIFObjectType.VerticalList, XDIFObjectType.HorizontalList
                    ListAndTableFunctions.InsertList(
                        New DataList(activeCell, list, listType)
                    )
                Case XDIFObjectType.List_Validation
                    ListAndTableFunctions.InsertValidationList(listName)
                Case XDIFObjectType.PivotTable, XDIFObjectType.FlattenedPivotTable
                    ListAndTableFunctions.InsertPivotTable(
                        New PivotTable(
                            activeCell,
                            ListManager.Lists(listName),
                            listType
                        ),
                        listType
                    )
                Case Else
                    Throw New NotSupportedException()
            End Select

        Catch ex As Exception
            XDIFMsgBox.ShowEx(
                New InsightException(
                    String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_List"), displayName), ex
                )
            )
            excelStateManager.RestoreState()

        End Try
    End Sub

    ''' <summary>
    ''' Inserts a chosen table definition at the active cell and refuses the automation sheet. An OK
    ''' without a selection is turned into an error, and every failure is shown as critical with
    ''' Excel's state restored.
    ''' </summary>
    Friend Shared Sub InsertTable()
        Dim excelStateManager As ExcelStateManager = New ExcelStateManager()

        Try
            Call CheckExcelIsReady()

            If Not AutomationSheetHelper.AutomationSheet Is Nothing Then
                If AutomationSheetHelper.AutomationSheet.Name = ExcelProviders.Application.ActiveSheet.Name Then
                    Throw New Configuration.InsightException(
                        String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Into_Automation_Sheet"), ResourceHelper.GetString("InsightStrings", "Tables"))
                    )
                End If
            End If

            Using selectSource As SelectSourceObject =
                    New SelectSourceObject()

            selectSource.ObjectType = XDIFObjectType.Table

            If selectSource.ShowDialog = DialogResult.OK Then
                Dim insertObject As XDIFObjectBase = selectSource.SelectedObject

                If Not insertObject Is Nothing Then
                    Dim activeCell As IRange = ExcelProviders.Application.ActiveCell
                    ListAndTableFunctions.InsertTable(
                        New DataTable(activeCell, TableManager.Tables(insertObject.Name)),
                        True
                    )
                Else
                    Throw New ApplicationException("No table was selected.")
                End If
            End If
            End Using
        Catch ex As Exception
            XDIFMsgBox.ShowEx(
                New InsightException(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_Table"), ex),
                2 'Critical
            )
            excelStateManager.RestoreState()
        End Try
    End Sub

    ''' <summary>
    ''' Needs an open workbook and at most one selected sheet, so group edit mode is refused. It
    ''' always returns Nothing and reports outcomes only through message boxes.
    ''' </summary>
    Friend Shared Function ObjectManager(mode As ObjectManagerMode) As Object
        If ExcelProviders.Application.Workbooks.Count > 0 Then
            If ExcelProviders.Application.ActiveWindow.SelectedSheets.HasAtMost(1) Then
                Try
                    CheckExcelIsReady()
                    ListAndTableFunctions.ShowObjectManager(mode)
                Catch ex As Exception
                    XDIFMsgBox.ShowEx(ex)
                End Try
            Else
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Enter_Manager"))
            End If
        Else
            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "No_Workbook_Open"))
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Shows the no-workbook message when none is open and returns Nothing either way.
    ''' </summary>
    Friend Shared Function ParameterManager() As Object
        If ExcelProviders.Application.Workbooks.Count > 0 Then
        Else
            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "No_Workbook_Open"))
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the add-in's own application object.
    ''' </summary>
    Public Shared Sub CheckExcelIsReady()
        CheckExcelIsReady(ExcelProviders.Application)
    End Sub

    ''' <summary>
    ''' Checks run in order and the first failure throws: no workbooks, then workbooks but none
    ''' active (reported as the Protected View warning), then a pending restart, then the test macro
    ''' call. A failed macro call becomes the Excel-busy message with the original error inside.
    ''' </summary>
    Friend Shared Sub CheckExcelIsReady(application As Interfaces.Excel.IApplication)
        If application.Workbooks.Count = 0 Then Throw New InsightException(ResourceHelper.GetString("InsightStrings", "No_Workbook_Open"))

        If application.ActiveWorkbook Is Nothing Then Throw New InsightException(ResourceHelper.GetString("Messages\General", "Protected_View_Warning"))

        If InsightAddIn.NeedsRestart Then
            Throw New InsightException(ResourceHelper.GetString("Messages\General", "SmartView_Needs_Restart"))
        End If

        Try
            application.Run("ExcelCallBackTest",
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            Throw New InsightException(ExcelStateManager.EXCELBUSYMESSAGE, ex)
        End Try
    End Sub

End Class
End Namespace
