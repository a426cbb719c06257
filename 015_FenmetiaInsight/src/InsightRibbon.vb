' Supplies the Excel-DNA ribbon callbacks for the add-in's tab: dynamic-menu content, button
' actions, toggle states and visibility tests, each found by the method name given in the ribbon
' XML. Menu content is built in two steps. A Get...MenuXML function lists XML fragments: a
' namespaced menu root, the category items, a separator, and a trailing insert button.
' BuildMenuItems then joins these fragments, or puts a single disabled button in their place when
' the menu cannot be used. Most actions first run CheckExcelIsReady, then hand the real work to
' ExcelAsyncUtil.QueueAsMacro and show failures through XDIFMsgBox.ShowEx. Ribbon_Loaded stores
' the IRibbonUI in InsightAddIn.InsightRibbon, where later callbacks use it to invalidate
' controls.
Imports System.Runtime.InteropServices
Imports ExcelDna.Integration
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Configuration.ThreadingStatus
Imports ExcelDna.Integration.CustomUI
Imports ExcelDna.Integration.Rtd

Namespace Fenmetia.Insight


''' <summary>
''' COM visibility lets Office call the ribbon callbacks below by name through late binding; a
''' callback renamed here must also be renamed in the ribbon XML.
''' </summary>
<ComVisible(True)>
Public NotInheritable Class InsightRibbon
    Inherits ExcelRibbon

    ''' <summary>
    ''' Cached task pane, created on demand by DiagnosticsTP and dropped there when the pane can no
    ''' longer be reached.
    ''' </summary>
    Private _diagnosticsTP As CustomTaskPane


#Region "Dynamic Lists"


#Region "Pivot Table Menu"

    ''' <summary>
    ''' getContent callback: returns the whole menu XML as one string. Lists.Count is the object
    ''' count passed in, so BuildMenuItems shows "No objects defined." when there are no lists.
    ''' </summary>
    Public Function PivotTableDynamicMenu_Content(control As ExcelDna.Integration.CustomUI.IRibbonControl) As String

        Dim xml = GetPivotTableMenuXML(XDIFObjectType.PivotTable)
        Return BuildMenuItems(xml, Lists.Count)
    End Function


    ''' <summary>
    ''' Same pipeline as the PivotTable menu, but the XML is built for the flattened object type, so
    ''' its categories and trailing button differ.
    ''' </summary>
    Public Function FlattenedPivotTableDynamicMenu_Content(control As ExcelDna.Integration.CustomUI.IRibbonControl) As String

        Dim xml = GetPivotTableMenuXML(XDIFObjectType.FlattenedPivotTable)
        Return BuildMenuItems(xml, Lists.Count)
    End Function


    ''' <summary>
    ''' onAction of the trailing "Insert PivotTable..." button; no list name is passed to
    ''' InsertList.
    ''' </summary>
    Public Sub PivotTableDynamicMenu_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.PivotTable)
    End Sub
    ''' <summary>
    ''' onAction of each list item in the menu; the clicked control's Tag is passed as the list to
    ''' insert.
    ''' </summary>
    Public Sub PivotTableDynamicMenuButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.PivotTable, control.Tag)
    End Sub

    Public Sub FlattenedPivotTableDynamicMenu_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.FlattenedPivotTable)
    End Sub
    Public Sub FlattenedPivotTableDynamicMenuButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.FlattenedPivotTable, control.Tag)
    End Sub


    ''' <summary>
    ''' Serves both pivot menus; any other object type is rejected before any XML is built.
    ''' </summary>
    Private Function GetPivotTableMenuXML(ByVal objectType As XDIFObjectType) As IEnumerable(Of String)
        ' Example: XDIFObjectType.Table reaches this check and throws ArgumentException, whose
        ' message includes the type.
        If objectType <> XDIFObjectType.PivotTable AndAlso objectType <> XDIFObjectType.FlattenedPivotTable Then
            Throw New ArgumentException(String.Format("Object type not supported: {0}", objectType))
        End If

        Dim menuItems = New List(Of String)
        ' The root of a dynamicMenu's content must be a menu element in the customui namespace, or
        ' Office rejects the XML.
        menuItems.Add("<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>")

        'Categories to be displayed
        Dim categories = CategoryManager.GetPivotTableCategories(ListMenuType.InsertAsPivotTable)
        ' Both pivot types take their categories from ListMenuType.InsertAsPivotTable; only the
        ' XML produced for them varies by objectType.
        menuItems.AddRange(categories.ToRibbonXML(objectType))

        ' Both pivot menus are built here, so a fixed separator id would appear in both; a new
        ' Guid in the id keeps each one unique.
        menuItems.Add(String.Format("<menuSeparator id='pivotListSeparator{0}' />", Guid.NewGuid))

        ' Each branch picks the label, imageMso and onAction for the trailing button; the onAction
        ' value must match a public callback name exactly.
        Select Case objectType
            Case XDIFObjectType.PivotTable
                Dim buttonId = "InsertPivot"
                ' GetButtonLabel looks up "InsertPivot_Label" in the resources and uses the
                ' English fallback when no resource exists.
                Dim buttonLabel = GetButtonLabel(buttonId, "Insert PivotTable...")
                menuItems.Add(String.Format("<button id='{0}{1}' label='{2}' imageMso='TableSummarizeWithPivot' onAction='PivotTableDynamicMenu_Action' />", buttonId, Guid.NewGuid, buttonLabel))

            Case XDIFObjectType.FlattenedPivotTable
                Dim buttonId = "InsertFlattenedPivot"
                Dim buttonLabel = GetButtonLabel(buttonId, "Insert Flattened PivotTable...")
                menuItems.Add(String.Format("<button id='{0}{1}' label='{2}' imageMso='CreateTable' onAction='FlattenedPivotTableDynamicMenu_Action' />", buttonId, Guid.NewGuid, buttonLabel))
        End Select

        menuItems.Add("</menu>")
        Return menuItems
    End Function

#End Region


#End Region

    ''' <summary>
    ''' Shared and without a control parameter, so it can be called with no ribbon control; it opens
    ''' the same manager mode as ListAndTableManagerButton_Action.
    ''' </summary>
    Public Shared Sub ListAndTableManager_Command()
        SharedCallbacks.ObjectManager(ObjectManagerMode.ListsAndTables)
    End Sub


    ''' <summary>
    ''' CheckExcelIsReady runs at once, so a not-ready Excel is reported right away. The print
    ''' itself is queued to run later as a macro on Excel's thread. The Try covers only the check
    ''' and the queuing, because the delegate runs after this method returns.
    ''' </summary>
    Public Sub AutomationPrintButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)

        Try
            CheckExcelIsReady()
            ExcelAsyncUtil.QueueAsMacro(
                Sub()
                    AutomationPrint()
                End Sub)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Same check-then-queue pattern as the print action, running AutomationSave.
    ''' </summary>
    Public Sub AutomationSaveButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try
            CheckExcelIsReady()
            ExcelAsyncUtil.QueueAsMacro(
                Sub()
                    AutomationSave()
                End Sub)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same check-then-queue pattern, running AutomationEmail.
    ''' </summary>
    Public Sub AutomationEmailButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try
            CheckExcelIsReady()
            ExcelAsyncUtil.QueueAsMacro(
               Sub()
                   AutomationEmail()
               End Sub)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same check-then-queue pattern, running DefineAutomationRanges in a macro context.
    ''' </summary>
    Public Sub DefineAutomationRangesButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try
            CheckExcelIsReady()
            ExcelAsyncUtil.QueueAsMacro(
               Sub()
                   DefineAutomationRanges()
               End Sub)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub



    ''' <summary>
    ''' Opens the object manager in lists-and-tables mode, the same call as the shared command
    ''' above.
    ''' </summary>
    Public Sub ListAndTableManagerButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        SharedCallbacks.ObjectManager(ObjectManagerMode.ListsAndTables)
    End Sub

    ''' <summary>
    ''' Opens the object manager in visualisations mode.
    ''' </summary>
    Public Sub VisualisationManagerButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        SharedCallbacks.ObjectManager(ObjectManagerMode.Visualisations)
    End Sub

    ''' <summary>
    ''' getPressed callback: reports the dashboard state of the active window, so the toggle shows
    ''' the current mode whenever the ribbon queries it.
    ''' </summary>
    Public Function DashboardModeGetPressed_Action(control As IRibbonControl) As Boolean
        Dim value As Boolean = False

        If IsInDashboardMode(ExcelProviders.Application.ActiveWindow) Then
            value = True
        End If

        Return value
    End Function


    ''' <summary>
    ''' Toggle: reads the active window's current mode and sets the opposite; a not-ready Excel or a
    ''' failure in SetDashboardMode is shown as a message.
    ''' </summary>
    Public Sub DashboardModeButton_Action(control As IRibbonControl)
        Try
            CheckExcelIsReady()
            Dim window = ExcelProviders.Application.ActiveWindow
            If IsInDashboardMode(window) Then
                SetDashboardMode(window, False)
            Else
                SetDashboardMode(window, True)
            End If
            window = Nothing


        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)

        End Try

    End Sub

#Region "Updated Ribbon"

#Region "Suppression tab"

    ''' <summary>
    ''' Hands off to DefineSuppression_Command; any error handling is that command's own.
    ''' </summary>
    Public Sub DefineSuppressionButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        DefineSuppression_Command()
    End Sub

    ''' <summary>
    ''' Records the current selection as the suppression range. Only an IRange selection is
    ''' accepted, so a selected shape or chart gets a message instead.
    ''' </summary>
    Public Sub SetSuppressionButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)

        Try
            Dim selection = ExcelProviders.Application.Selection
            If Not TypeOf (selection) Is Interfaces.Excel.IRange Then
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\Suppression", "Current_Range_Invalid"))
            Else
                ' The name is added to the active sheet's Names under "REP7CR".
                ' SuppressButton_Action and ClearRangesButton_Action use the same literal, so all
                ' three must stay in step.
                ExcelProviders.Application.ActiveSheet.Names.Add("REP7CR", selection)

            End If

        Catch ex As Exception

            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same as setting the suppression range, but the selection is stored under
    ''' "SuppressionExclude".
    ''' </summary>
    Public Sub SetExcludeButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try

            Dim selection = ExcelProviders.Application.Selection
            If Not TypeOf (selection) Is Interfaces.Excel.IRange Then
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\Suppression", "Current_Range_Invalid"))
            Else
                ' This name is later deleted by ClearRangesButton_Action under the same literal.
                ExcelProviders.Application.ActiveSheet.Names.Add("SuppressionExclude", selection)

            End If

        Catch ex As Exception

            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes both names from the active sheet, "REP7CR" first and then "SuppressionExclude". An
    ''' exception from either call is shown as a message.
    ''' </summary>
    Public Sub ClearRangesButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try

            Dim sheet = ExcelProviders.Application.ActiveSheet
            NameManager.DeleteName(sheet, "REP7CR")
            NameManager.DeleteName(sheet, "SuppressionExclude")

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    Public Sub UnsuppressButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try
            ' Exceptions from the unsuppress command are shown as messages instead of escaping the
            ' callback.
            UnSuppress_Command()

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure a suppression range exists before Suppress_Command runs. If NameManager finds
    ''' none, the user is asked whether to use the current selection.
    ''' </summary>
    Public Sub SuppressButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try
            CheckExcelIsReady()

            With ExcelProviders.Application
                Dim zeroSuppressionName = NameManager.GetZeroSuppresion(ExcelProviders.Application)
                ' No existing range: OK stores the selection as "REP7CR" and carries on; Cancel
                ' leaves without suppressing anything.
                If zeroSuppressionName Is Nothing Then
                    If MessageBox.Show(ResourceHelper.GetString("Messages\Suppression", "No_Suppression_Range_Current_Will_Be_Used") & Environment.NewLine & Environment.NewLine &
                                       ResourceHelper.GetString("Messages\Suppression", "To_Redefine_Click_Define_Suppression"),
                                       AppSettingshelpers.ProductName,
                                       MessageBoxButtons.OKCancel,
                                       MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.OK Then

                        Dim selection = .Selection
                        If Not TypeOf (selection) Is Interfaces.Excel.IRange Then
                            ' Thrown inside the Try, so the outer Catch shows it, and
                            ' Suppress_Command is not reached.
                            Throw New InsightException(ResourceHelper.GetString("Messages\Suppression", "Current_Range_Invalid"))
                        Else
                            .ActiveSheet.Names.Add("REP7CR", selection)

                        End If
                    Else
                        ' Exit Sub inside the Try: the user cancelled, so nothing runs and no
                        ' message is shown.
                        Exit Sub
                    End If

                End If
                ' Reached when a suppression name already existed or has just been created from
                ' the selection.
                Suppress_Command()

            End With


        Catch ex As Exception

            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

#End Region


#Region "Visualisations"

#Region "VisualisationsForm"

    ''' <summary>
    ''' getContent for the visualisation menu; the object count comes from the visualisation list,
    ''' not from Lists.
    ''' </summary>
    Public Function VisualisationMenu_Content(control As ExcelDna.Integration.CustomUI.IRibbonControl) As String

        Dim xmllines = GetVisualisationMenuXML()
        Return BuildMenuItems(xmllines, VisualisationManager.Visualisations.Count)

    End Function

    ''' <summary>
    ''' The trailing "Insert Visualisation..." button.
    ''' </summary>
    Public Sub VisualisationDynamicMenuButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        XDIFInsertVisualisation()
    End Sub

    ''' <summary>
    ''' Gallery onAction signature: Office passes the chosen item's id and index; only the id is
    ''' used, as the visualisation name.
    ''' </summary>
    Public Sub VisualisationDynamicGalleryButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl, selectedId As String, selectedIndex As Integer)
        XDIFInsertVisualisationByName(selectedId)
    End Sub

    ''' <summary>
    ''' Friend Shared, so it can be called without a ribbon instance. Unlike the other menus it uses
    ''' large items and puts the insert button first, above the separator and the categories.
    ''' </summary>
    Friend Shared Function GetVisualisationMenuXML() As String()
        Dim menuItems = New List(Of String)
        menuItems.Add("<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='large'>")
        ' image='CircularGauges' is the id that Ribbon_LoadImage maps to the CircularGauge
        ' resource; the Guid makes the button id unique on each build.
        menuItems.Add("<button id='InsertVisualisation" & Guid.NewGuid.ToString & "' label='Insert Visualisation...' image='CircularGauges' onAction='VisualisationDynamicMenuButton_Action' />")
        menuItems.Add("<menuSeparator id='visualizationListSeparator' />")


        'Categories to be displayed
        Dim categories = CategoryManager.GetVisualisationCategories
        ' Each visualisation category adds one XML string of its own, appended in the order
        ' CategoryManager returns them.
        For Each c In categories
            menuItems.Add(c.ToVisualisationRibbonMenuXMLString(True))
        Next

        menuItems.Add("</menu>")

        ' Returned as an array; BuildMenuItems accepts it as an IEnumerable(Of String).
        Return menuItems.ToArray
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Starts activation; ActivateButtonEnabled disables this button while
    ''' InsightAddIn.IsActivating is True.
    ''' </summary>
    Public Sub ActivateButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Activate()
    End Sub

    Public Sub ConfigureButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        ' Gives XDIFMsgBox a title before Configure runs, so any message shown during
        ' configuration carries the product name; an existing title is kept.
        If String.IsNullOrEmpty(XDIFMsgBox.Title) Then
            XDIFMsgBox.Title = AppSettingshelpers.ProductName
        End If
        Configure()
    End Sub

    Public Sub ConfigureUserAuthentication_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        ConfigureUser()

    End Sub

    ''' <summary>
    ''' Shows the About dialog through the shared callback.
    ''' </summary>
    Public Sub AboutButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        SharedCallbacks.About()
    End Sub

    ''' <summary>
    ''' The lock and unlock buttons below each pass straight to a command of matching scope: range,
    ''' worksheet or workbook.
    ''' </summary>
    Public Sub DeleteDrillDownButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        DeleteDrillDown_Command()
    End Sub

    Public Sub LockFormulasRangeButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        LockFormulasRange_Command()
    End Sub
    Public Sub LockFormulasButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        LockFormulas_Command()
    End Sub
    Public Sub LockFormulasWorksheetButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        LockFormulasWorksheet_Command()
    End Sub
    Public Sub LockFormulasWorkbookButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        LockFormulasWorkbook_Command()
    End Sub
    Public Sub UnlockFormulasRangeButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        UnlockFormulasRange_Command()
    End Sub
    Public Sub UnlockFormulasWorksheetButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        UnlockFormulasWorksheet_Command()
    End Sub
    Public Sub UnlockFormulasWorkbookButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        UnlockFormulasWorkbook_Command()
    End Sub

    ''' <summary>
    ''' Lazily creates the diagnostics task pane and checks that a cached one still works before
    ''' returning it.
    ''' </summary>
    Private ReadOnly Property DiagnosticsTP() As CustomTaskPane
        Get
            If _diagnosticsTP IsNot Nothing Then
                Try
                    ' Reading Visible serves only as a probe of the COM pane; the value itself is
                    ' not used.
                    Dim b = _diagnosticsTP.Visible

                Catch ex As COMException When ex.ErrorCode = -2146827864
                    _diagnosticsTP = Nothing
                End Try
            End If

            If _diagnosticsTP Is Nothing Then
                ' The new pane hosts a DiagnosticsExplorer, which receives the cache diagnostics
                ' singleton and a reference back to its own pane.
                _diagnosticsTP = CustomTaskPaneFactory.CreateCustomTaskPane(GetType(DiagnosticsExplorer), "Cache Diagnostics")
                With CType(_diagnosticsTP.ContentControl, DiagnosticsExplorer)
                    .Diagnostics = CacheDiagnostics.Instance
                    .TaskPane = _diagnosticsTP
                End With
            End If

            Return _diagnosticsTP
        End Get

    End Property

    ''' <summary>
    ''' Shows diagnostics through a new DiagnosticsController on each click, not through the cached
    ''' task pane.
    ''' </summary>
    Public Sub DiagnosticsButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Dim dc = New DiagnosticsController
        dc.ShowForm()

    End Sub


    ''' <summary>
    ''' getPressed: reads the stored developer-mode setting, so the checkbox matches it after a
    ''' reload or invalidation.
    ''' </summary>
    Public Function DeveloperModeCheckBox_Pressed(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return AppSettingshelpers.DeveloperMode
    End Function


    ''' <summary>
    ''' Order of steps: store the setting, retitle the message box, notify the add-in only when the
    ''' mode is switched on, then start or stop configuration file watching to match.
    ''' </summary>
    Public Sub DeveloperModeCheckBox_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl, pressed As Boolean)

        AppSettingshelpers.DeveloperMode = pressed

        ' Example: pressed True gives "<ProductName> - Developer Mode"; pressed False gives the
        ' product name alone.
        XDIFMsgBox.Title = AppSettingshelpers.ProductName &
                            If(pressed, " - Developer Mode", "")
        If pressed Then
            InsightAddIn.OnDeveloperModeActivated()
        End If

        ConfigurationManager.WatchFiles(pressed)
    End Sub

    ''' <summary>
    ''' getPressed: reflects the stored logging setting.
    ''' </summary>
    Public Function LoggingCheckBox_Pressed(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return AppSettingshelpers.EnableLogging
    End Function

    ''' <summary>
    ''' existingValue is read before the change so the exception filter can tell a failed switch-on
    ''' from other failures.
    ''' </summary>
    Public Sub LoggingCheckBox_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl, pressed As Boolean)
        Dim existingValue = AppSettingshelpers.EnableLogging
        Try


            AppSettingshelpers.EnableLogging = pressed
            InsightAddIn.EnableLogging(pressed)

        Catch ex As Exception When pressed And Not existingValue
            ' Reverts the stored setting, shows the error, and invalidates this control so Office
            ' calls LoggingCheckBox_Pressed again and the box shows unticked.
            AppSettingshelpers.EnableLogging = False

            XDIFMsgBox.ShowEx(New InsightException("Unable to start logging", ex), 2)
            InsightAddIn.InsightRibbon.InvalidateControl(control.Id)

        End Try

    End Sub

    ''' <summary>
    ''' The model builder is given the current connection collection at the moment of the click.
    ''' </summary>
    Public Sub BuildModelButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Dim d = New BuildModelController(ConnectionManager.Connections)
        d.ShowForm()

    End Sub

    Public Sub ViewErrorsButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        ' The errors view is bound to the add-in's exception history view model.
        Dim d = New ExceptionsViewController(InsightAddIn.ExceptionHistoryViewModel)
        d.ShowForm()
    End Sub

    ''' <summary>
    ''' Always reports unpressed, whatever value DataProvider.LiteralParameterOverride holds, so the
    ''' checkbox shows off whenever Office queries it.
    ''' </summary>
    Public Function LiteralParameterCheckBox_Pressed(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return False
    End Function

    Public Sub LiteralParameterCheckBox_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl, pressed As Boolean)
        ' The pressed state becomes the override used by DataProvider.
        DataProvider.LiteralParameterOverride = pressed
    End Sub


    ''' <summary>
    ''' getEnabled: false while activation is running, so a second activation can't be started from
    ''' this button.
    ''' </summary>
    Public Function ActivateButtonEnabled(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return Not InsightAddIn.IsActivating
    End Function

#Region "Horizontal List"

    ''' <summary>
    ''' getContent for the row-list menu; empty Lists gives the disabled "No objects defined."
    ''' entry.
    ''' </summary>
    Public Function HorizontalListDynamicMenu_Content(control As ExcelDna.Integration.CustomUI.IRibbonControl) As String

        Dim xmllines = GetHorizontalListMenuXML()
        Return BuildMenuItems(xmllines, Lists.Count)
    End Function


    ''' <summary>
    ''' The trailing "Insert List as Row..." button; no list name is passed to InsertList.
    ''' </summary>
    Public Sub HorizontalListDynamicMenu_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.HorizontalList)
    End Sub

    ''' <summary>
    ''' The clicked item's Tag names the list to insert as a row.
    ''' </summary>
    Public Sub HorizontalListDynamicMenuButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.HorizontalList, control.Tag)
    End Sub

    ''' <summary>
    ''' Categories are filtered by ListMenuType.InsertAsRow, so only lists offered as rows appear.
    ''' </summary>
    Private Function GetHorizontalListMenuXML() As IEnumerable(Of String)
        Dim buttonId = "InsertHorizontalList"
        Dim buttonLabel = GetButtonLabel(buttonId, "Insert List as Row...")

        Dim menuItems = New List(Of String)
        menuItems.Add("<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>")

        'Categories to be displayed
        Dim categories = CategoryManager.GetListCategories(ListMenuType.InsertAsRow)
        menuItems.AddRange(categories.ToRibbonXML(XDIFObjectType.HorizontalList))

        menuItems.Add("<menuSeparator id='functionListSeparator' />")

        ' The label goes into a single-quoted attribute; GetButtonLabel XML-encodes resource text,
        ' while the fallback literal is used as written.
        menuItems.Add("<button id='" & buttonId & Guid.NewGuid.ToString & "' label='" & buttonLabel & "' imageMso='TableStyleRowHeaders' onAction='HorizontalListDynamicMenu_Action' />")
        menuItems.Add("</menu>")

        Return menuItems
    End Function

#End Region

    ''' <summary>
    ''' getContent for the table menu; the object count is the number of defined tables.
    ''' </summary>
    Public Function TableDynamicMenu_Content(control As IRibbonControl) As String

        Dim xmllines = GetTableMenuXML()
        Return BuildMenuItems(xmllines, TableManager.Tables.Count)
    End Function
    Public Sub TableDynamicMenu_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        ' The trailing "Insert Table..." button.
        InsertTable()
    End Sub
    ''' <summary>
    ''' Inserts the table named by the clicked item's Tag at the active cell. ExcelStateManager is
    ''' created before any change so the Catch can restore Excel's state.
    ''' </summary>
    Public Sub TableDynamicMenuButton_Action(control As IRibbonControl)

        Dim stateManager = New ExcelStateManager()

        Try
            Dim tableName = control.Tag
            Dim anchor = ExcelProviders.Application.ActiveCell
            ' The table definition is looked up in TableManager.Tables by that name and anchored
            ' at the active cell.
            Dim dest = New DataTable(anchor, TableManager.Tables(tableName))

            ListAndTableFunctions.InsertTable(dest, True)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(
                New InsightException(ResourceHelper.GetString("Messages\ListsAndTables",
                                                             "Error_Inserting_Table"),
                                    ex), 2)
            ' Restores the Excel state only on failure, after the wrapped error has been shown.
            stateManager.RestoreState()
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the other list menus, but the categories are table categories and the label
    ''' is a fixed string, not a resource.
    ''' </summary>
    Private Function GetTableMenuXML() As IEnumerable(Of String)
        Dim menuItems = New List(Of String) From {
          "<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>"
        }

        'Categories to be displayed
        Dim categories = CategoryManager.GetTableCategories
        menuItems.AddRange(categories.ToRibbonXML(XDIFObjectType.Table))

        menuItems.Add("<menuSeparator id='functionListSeparator' />")

        menuItems.Add("<button id='" & "InsertTable" & Guid.NewGuid.ToString & "' label='Insert Table...' imageMso='CreateTable' onAction='TableDynamicMenu_Action' />")

        menuItems.Add("</menu>")

        Return menuItems
    End Function


#Region "Validation List"

    ''' <summary>
    ''' getContent for the pop-up (validation) list menu.
    ''' </summary>
    Public Function ValidationListDynamicMenu_Content(control As ExcelDna.Integration.CustomUI.IRibbonControl) As String
        Dim xmllines = GetValidationListMenuXML()
        Return BuildMenuItems(xmllines, Lists.Count)
    End Function

    Public Sub ValidationListDynamicMenu_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        ' The trailing "Insert List as Pop-up..." button; no list name is passed.
        InsertList(XDIFObjectType.ValidationList)
    End Sub

    Public Sub ValidationListDynamicMenuButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        ' The clicked item's Tag names the list to insert as a pop-up.
        InsertList(XDIFObjectType.ValidationList, control.Tag)
    End Sub

    ''' <summary>
    ''' Friend Shared, so it is callable without a ribbon instance; categories are filtered by
    ''' ListMenuType.InsertAsPopup.
    ''' </summary>
    Friend Shared Function GetValidationListMenuXML() As IEnumerable(Of String)
        Dim buttonId = "InsertPopupList"
        Dim buttonLabel = GetButtonLabel(buttonId, "Insert List as Pop-up...")

        Dim menuItems = New List(Of String)
        menuItems.Add("<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>")

        'Categories to be displayed
        Dim categories = CategoryManager.GetListCategories(ListMenuType.InsertAsPopup)
        menuItems.AddRange(categories.ToRibbonXML(XDIFObjectType.ValidationList))

        menuItems.Add("<menuSeparator id='functionListSeparator' />")

        menuItems.Add("<button id='" & buttonId & Guid.NewGuid.ToString & "' label='" & buttonLabel & "' imageMso='FieldChooser' onAction='ValidationListDynamicMenu_Action' />")
        menuItems.Add("</menu>")

        Return menuItems
    End Function
#End Region

    ''' <summary>
    ''' getContent for the functions menu; FunctionManager.Functions.Count decides the "No objects
    ''' defined." case.
    ''' </summary>
    Public Function FunctionsDynamicMenu_Content(control As ExcelDna.Integration.CustomUI.IRibbonControl) As String

        Dim xmllines = GetFunctionMenuXML()
        Return BuildMenuItems(xmllines, FunctionManager.Functions.Count)
    End Function
    Public Sub FunctionsDynamicMenu_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        ' Runs through Excel's Application.Run under the macro name "XDIFInsertFunction", with the
        ' item's Tag as its argument, rather than calling the code directly.
        ExcelProviders.Application.Run("XDIFInsertFunction", control.Tag)

    End Sub
    Private Function GetFunctionMenuXML() As IEnumerable(Of String)
        Dim menuItems = New List(Of String)
        menuItems.Add("<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>")

        'Categories to be displayed
        Dim categories = CategoryManager.GetFunctionCategories
        menuItems.AddRange(categories.ToRibbonXML(XDIFObjectType.Function))

        menuItems.Add("<menuSeparator id='functionListSeparator' />")

        ' idMso reuses Excel's built-in Insert Function command, so this button needs no callback.
        menuItems.Add("<button idMso='FunctionWizard' />")

        menuItems.Add("</menu>")
        Return menuItems
    End Function

#End Region

    ''' <summary>
    ''' Queues a refresh of the active workbook once Excel is ready; the Boolean result is always
    ''' True.
    ''' </summary>
    Public Function RefreshWorkbookButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Try
            CheckExcelIsReady()
            ExcelAsyncUtil.QueueAsMacro(
                Sub()
                    XDIFRefreshActiveWorkbook(True)
                End Sub)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Queues a refresh of the selected worksheets, with the same pattern and result as the
    ''' workbook refresh.
    ''' </summary>
    Public Function RefreshWorksheetButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean

        Try
            CheckExcelIsReady()
            ExcelAsyncUtil.QueueAsMacro(
                Sub()
                    XDIFRefreshSelectedWorksheets(True)
                End Sub)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Queues a refresh of the current range.
    ''' </summary>
    Public Function RefreshRangeButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Try
            CheckExcelIsReady()
            ExcelAsyncUtil.QueueAsMacro(
                Sub()
                    XDIFRefreshRange(True)
                End Sub)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows the threading options form modally, owned by Excel's native window. Only
    ''' InsightException is caught here; other exceptions escape the callback.
    ''' </summary>
    Public Function ThreadingButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Try
            'the Using statement ensures that the form's Dispose method is called
            CheckExcelIsReady()
            Using formController = New ThreadingOptions
                formController.ShowDialog(ExcelProviders.Application.NativeWindow)
            End Using

        Catch ex As InsightException
            XDIFMsgBox.ShowEx(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The cancel, clear-cache and refresh-options callbacks call their commands directly, without
    ''' a readiness check, and always return True.
    ''' </summary>
    Public Function CancelRefreshButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        XDIFMenuCancelRefresh()
        Return True
    End Function

    Public Function ClearCacheButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        XDIFMenuClearCache()
        Return True
    End Function

    Public Function RefreshOptionsButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        RefreshOptions_Command()
        Return True
    End Function

#Region "Vertical List"

    ''' <summary>
    ''' getContent for the column-list menu.
    ''' </summary>
    Public Function VerticalListDynamicMenu_Content(control As ExcelDna.Integration.CustomUI.IRibbonControl) As String

        Dim xmllines = GetVerticalListMenuXML()
        Return BuildMenuItems(xmllines, Lists.Count)
    End Function


    ''' <summary>
    ''' The trailing "Insert List as Column..." button; no list name is passed.
    ''' </summary>
    Public Sub VerticalListDynamicMenu_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.VerticalList)
    End Sub

    ''' <summary>
    ''' The clicked item's Tag names the list to insert as a column.
    ''' </summary>
    Public Sub VerticalListDynamicMenuButton_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        InsertList(XDIFObjectType.VerticalList, control.Tag)
    End Sub

    ''' <summary>
    ''' Categories are filtered by ListMenuType.InsertAsColumn.
    ''' </summary>
    Private Function GetVerticalListMenuXML() As IEnumerable(Of String)
        Dim buttonId = "InsertVerticalList"
        Dim buttonLabel = GetButtonLabel(buttonId, "Insert List as Column...")

        Dim menuItems = New List(Of String)
        menuItems.Add("<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>")

        'Categories to be displayed
        Dim categories = CategoryManager.GetListCategories(ListMenuType.InsertAsColumn)
        menuItems.AddRange(categories.ToRibbonXML(XDIFObjectType.VerticalList))

        menuItems.Add("<menuSeparator id='functionListSeparator' />")

        menuItems.Add("<button id='" & buttonId & Guid.NewGuid.ToString & "' label='" & buttonLabel & "' imageMso='TableStyleFirstColumn' onAction='VerticalListDynamicMenu_Action' />")
        menuItems.Add("</menu>")

        Return menuItems
    End Function


#End Region


    ''Ribbon Helper Callbacks
    Public Sub Ribbon_Loaded(ribbon As ExcelDna.Integration.CustomUI.IRibbonUI)
        ' Storing the IRibbonUI lets other code invalidate controls, as LoggingCheckBox_Action
        ' does after a failed switch-on.
        InsightAddIn.InsightRibbon = ribbon

        ' The synchronisation context is set up here, when the ribbon loads.
        ExcelWindow.InitialiseSynchronisationContext()

    End Sub

    ''' <summary>
    ''' Returns the CustomUI resource after ExcelHelpers resolves it against a wrapper of the
    ''' running Excel application. RibbonID is not used.
    ''' </summary>
    Public Overrides Function GetCustomUI(RibbonID As String) As String

        Dim customUI As String
        ' The Using block disposes the wrapper as soon as the XML has been resolved.
        Using application = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, False)
            customUI = ExcelHelpers.GetResolvedCustomUI(My.Resources.CustomUI, application)
        End Using


        Return customUI
    End Function

    Public Overrides Sub OnBeginShutdown(ByRef custom As System.Array)
        Try
            ' A failure in Close is only written to the trace, so it doesn't stop Excel shutting
            ' down.
            InsightAddIn.Close()
        Catch ex As Exception
            Trace.WriteLine($"Unexpected Error: InsightAddIn.Close() - {ex.Message}")
        End Try
    End Sub

    'Returns the button label from the resource file or uses the fallback value
    Private Shared Function GetButtonLabel(buttonId As String, fallBackText As String) As String
        ' Example: "InsertPivot" gives the key "InsertPivot_Label". When the lookup returns that
        ' key unchanged, the fallback "Insert PivotTable..." is used.
        Dim labelKey = buttonId & "_Label"
        Dim label = XMLEncodeX(ResourceHelper.GetString("Ribbon\ListsAndTables", labelKey))
        Dim buttonLabel As String
        If label = labelKey Then
            buttonLabel = fallBackText
        Else
            buttonLabel = label
        End If
        Return buttonLabel
    End Function

    ' Icons proved through a Delegate Function
    Public Function Ribbon_LoadImage(imageId As String) As Drawing.Bitmap

        ' loadImage callback: two ids map to embedded resources; any other id is treated as a
        ' visualisation image served by the visualisation COM add-in.
        Dim ComCustomUI As Object = Nothing

        Try
            Select Case imageId

                Case "DeleteDrillDown"
                    Return My.Resources.DeleteDrillDown
                Case "CircularGauges"
                    Return My.Resources.CircularGauge
                Case Else

                    If InsightAddIn.VisualisationAddin IsNot Nothing Then
                        ' Setting Connect to True loads the COM add-in. Its Object is used only if
                        ' Connect reads back True afterwards.
                        InsightAddIn.VisualisationAddin.Connect = True
                        If InsightAddIn.VisualisationAddin.Connect Then
                            ComCustomUI = InsightAddIn.VisualisationAddin.Object
                        End If
                    End If


                    If ComCustomUI IsNot Nothing Then

                        ' Ids may carry an "_asat_" suffix; only the part before it is the
                        ' visualisation id. Example: "Gauge1_asat_2" gives "Gauge1". Because the
                        ' test is index > 0, an id that starts with "_asat_" is kept whole.
                        Dim index = imageId.IndexOf("_asat_")
                        Dim visualisationId As String
                        If index > 0 Then
                            visualisationId = imageId.Substring(0, index)
                        Else
                            visualisationId = imageId
                        End If
                        If VisualisationManager.Visualisations.Contains(visualisationId) Then
                            ' ComCustomUI is typed As Object, so GetVisualisationImage is called
                            ' late-bound on the add-in's object. Unknown ids fall through and
                            ' return Nothing.
                            Return ComCustomUI.GetVisualisationImage(visualisationId)
                        End If

                    End If

            End Select

        Catch ex As COMException
            ' COM failures and all other failures are wrapped with different messages, so the two
            ' cases can be told apart.
            Throw New InsightException("Unable to connect to Visualisation COM Addin.", ex)
        Catch ex As Exception
            Throw New InsightException("Unable to activate Visualisation COM Addin.", ex)

        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the menu XML: the first failing check replaces the whole menu with one disabled
    ''' button, otherwise the fragments are joined in order.
    ''' </summary>
    Public Function BuildMenuItems(ByVal menuItems As IEnumerable(Of String), ByVal objectCount As Integer) As String

        Dim message = ""
        'Test whether the controls should be enabled or show a message instead.
        If ExcelProviders.Application.ActiveWorkbook Is Nothing Then
            message = "<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>" &
                        "<button id='disabledButton' label='" & ResourceHelper.GetString("InsightStrings", "No_Workbook_Open") & "' enabled='false'/>" &
                      "</menu>"

        ElseIf objectCount = 0 Then
            message = "<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>" &
                        "<button id='disabledButton' label='" & "No objects defined." & "' enabled='false'/>" &
                    "</menu>"

        ElseIf ExcelDnaUtil.IsInFunctionWizard Then
            message = "<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>" &
                            "<button id='disabledButton' label='" & "Function wizard open." & "' enabled='false'/>" &
                      "</menu>"
        ElseIf IsSmartViewWindowOpen({GetType(InsightForm(Of DiagnosticsExplorer)), GetType(PleaseWait)}) Then
            ' Reached when a form of one of the listed types (the diagnostics explorer form or
            ' PleaseWait) is open; the label includes the product name.
            message = "<menu xmlns='http://schemas.microsoft.com/office/2006/01/customui' itemSize='normal'>" &
                            "<button id='disabledButton' label='" & AppSettingshelpers.ProductName & " dialog open." & "' enabled='false'/>" &
                      "</menu>"
        Else
            ' Fragments are concatenated without separators; each one must already be well-formed
            ' XML.
            For Each item In menuItems
                message = message & item.ToString
            Next

        End If

        Return message
    End Function


    ''' <summary>
    ''' getVisible for controls shown only until the add-in is activated.
    ''' </summary>
    Public Function VisibleBeforeActivated(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return Not InsightAddIn.IsActivated
    End Function

    Public Function VisibleAfterActivated(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Once activated, a control with an empty Tag is always visible; otherwise FeatureManager
        ' decides by that Tag.
        Return InsightAddIn.IsActivated AndAlso (String.IsNullOrEmpty(control.Tag) OrElse FeatureManager.IsFeatureVisible(control.Tag))
    End Function

    Public Function ListMenuVisibleAfterActivated(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Also hides the control until at least one table or list exists.
        Return VisibleAfterActivated(control) AndAlso (TableManager.Tables.Count > 0 OrElse ListManager.Lists.Count > 0)
    End Function


    Public Function FunctionsVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return (FunctionManager.Functions.Count > 0)

    End Function

    Public Function TablesVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return (TableManager.Tables.Count > 0)

    End Function

    Public Function VerticalListsVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Visibility depends on the number of categories for this menu type, not on the total list
        ' count, so lists without row/column/pop-up categories don't show these menus.
        Return (CategoryManager.GetListCategories(ListMenuType.InsertAsColumn).Count > 0)

    End Function

    Public Function HorizontalListsVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return (CategoryManager.GetListCategories(ListMenuType.InsertAsRow).Count > 0)

    End Function

    Public Function PopupListsVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return (CategoryManager.GetListCategories(ListMenuType.InsertAsPopup).Count > 0)

    End Function

    Public Function PivotTablesVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return (CategoryManager.GetPivotTableCategories(ListMenuType.InsertAsPivotTable).Count > 0)

    End Function

    Public Function ListSeparatorVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Visible when tables plus lists number at least one; unlike
        ' ListMenuVisibleAfterActivated, activation isn't checked.
        Return (TableManager.Tables.Count + ListManager.Lists.Count) > 0

    End Function

    Public Function ThreadingOptionsVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Threading options appear only while at least one function uses the threaded execution
        ' mode.
        Return (FunctionManager.Functions.Any(Function(f) f.ExecutionMode = FunctionExecutionMode.Threaded))

    End Function


    Public Function EventViewerVisible(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Visible only when event logging is enabled in the settings.
        Return AppSettingshelpers.LogEvents

    End Function


End Class

End Namespace
