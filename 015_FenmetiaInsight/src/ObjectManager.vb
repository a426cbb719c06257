' Provides the single dialog window that lists the named data objects on the active Excel
' worksheet and lets the user filter, insert, edit, rename, delete and migrate them. Instance
' builds the form lazily. Load records the active cell, sheet and window, cleans up names and
' starts a thread-pool task. That task calls Databind, which collects items on the UI thread
' through getItems and hands them to DatabindPrivate to bind the grid and preselect the row under
' the active cell. Row changes go through CurrentChanged into HighlightNameInfo, which selects and
' scrolls to the item's range. The shared active-cell and active-sheet fields tie binding,
' highlighting and migration together.
Option Explicit On

Imports System.Threading
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Friend Class ObjectManager

#Region " Private Shared Fields "
    ' Single instance of the dialog
    Private Shared _instance As ObjectManager
    ''' <summary>
    ''' Opacity saved by HideForm and restored by ShowForm. Hiding sets opacity to zero instead of
    ''' hiding the window, so IsShowing stays true while a nested edit or insert is running.
    ''' </summary>
    Private _orginalOpacity As Double
#End Region

#Region " Private Fields "

    ''' <summary>
    ''' Chooses between lists-and-tables and visualisations behaviour. It drives menu visibility in
    ''' Load, item filtering in getItems, how HighlightNameInfo selects an item, and what happens on
    ''' close.
    ''' </summary>
    Private _Mode As ObjectManagerMode

    ''' <summary>
    ''' True while MigrateObjects is running. CellFormatting reads it to colour processed rows, and
    ''' the migration callbacks read it to decide whether to rebind.
    ''' </summary>
    Private _MigrationInProgress As Boolean
    ''' <summary>
    ''' Active cell captured at load, on refresh, when highlighting, after column edits and after
    ''' migration. DatabindPrivate uses it to pick the row to select after each bind.
    ''' </summary>
    Private Shared _activeCell As IRange
    ''' <summary>
    ''' Worksheet that was active when the form loaded. Item addresses are resolved against it in
    ''' DatabindPrivate, and it is reactivated after binding, before each highlight and on close in
    ''' lists-and-tables mode. CreateObjectArguments reads user values from it.
    ''' </summary>
    Private Shared _activeWorksheet As IWorksheet
    ' ReSharper disable NotAccessedField.Local
    Private Shared _activeWindow As IWindow
    ' ReSharper restore NotAccessedField.Local
    Private _partialyBound As Boolean = False
    ''' <summary>
    ''' Index of the row last matched to the active cell in DatabindPrivate. If no row matches, it
    ''' keeps its previous value.
    ''' </summary>
    Private _loadedRowIndex As Integer = 0
    ''' <summary>
    ''' Filter key set by the filter menu handlers and mapped by GetNameInfos. The initial empty
    ''' value falls through to the same result as "AllItems".
    ''' </summary>
    Private _filterSelected As String = String.Empty
#End Region


#Region " Private Constructor "

    ''' <summary>
    ''' Private so the form can only be obtained through Instance. The opacity is read before
    ''' InitializeComponent, so it is the value in place before any designer settings are applied.
    ''' </summary>
    Private Sub New()

        ' Save form opacity
        _orginalOpacity = Opacity

        MigrationInProgress = False
        ' This call initializes all components of the form.
        InitializeComponent()

    End Sub

#End Region

#Region " Public Shared Methods "
    ''' <summary>
    ''' True only when the instance exists, has a window handle and is visible. RefreshIfShowing
    ''' checks it so outside callers can refresh the list without creating the form.
    ''' </summary>
    Friend Shared ReadOnly Property IsShowing() As Boolean
        Get
            Return _instance IsNot Nothing AndAlso _instance.IsHandleCreated AndAlso _instance.Visible
        End Get
    End Property


    ''' <summary>
    ''' Creates the form on first access. ObjectManager_Disposed sets the field back to Nothing, so
    ''' the next access after disposal builds a new form.
    ''' </summary>
    Friend Shared ReadOnly Property Instance() As ObjectManager
        Get
            'Return a unique Instance of the form
            If _instance Is Nothing Then
                _instance = New ObjectManager()
            End If
            Return _instance
        End Get
    End Property


    ''' <summary>
    ''' Recaptures the active cell first so the rebind selects the row under the user's current
    ''' cell. It then highlights data objects again, because a changed selection can leave the
    ''' filtered list out of step.
    ''' </summary>
    Friend Shared Sub RefreshIfShowing()
        If IsShowing Then
            _activeCell = ExcelProviders.Application.ActiveCell
            _instance.Databind()
            ' If we are hightlighting a list the filter will be out of sync
            _instance.HighlightCurrentRange(True)
        End If
    End Sub

    Friend Property Mode() As ObjectManagerMode
        Get
            Return _Mode
        End Get
        Set(ByVal value As ObjectManagerMode)
            _Mode = value
        End Set
    End Property

    Private Property MigrationInProgress() As Boolean
        Get
            Return _MigrationInProgress
        End Get
        Set(ByVal value As Boolean)
            _MigrationInProgress = value
        End Set
    End Property

    Private Shared Sub HighlightDataObjects(ByVal worksheet As IWorksheet, ByVal uniqueId As String)

        Dim ws As IWorksheet

        ws = worksheet

        With ws
            Dim protectContents As Boolean = ws.ProtectContents

        End With

    End Sub


    ''' <summary>
    ''' Uses the binding source's current item and passes it on. An empty list gives Nothing, which
    ''' only disables the edit buttons.
    ''' </summary>
    Private Sub HighlightCurrentRange(ByVal highlightObjects As Boolean)
        Dim ni As NameInfo = NameInfoCollectionBindingSource.Current

        HighlightNameInfo(highlightObjects, ni)


    End Sub

    ''' <summary>
    ''' Finds the item's destination range once, through a NameManager for the active sheet. With no
    ''' item, or no range found, the edit buttons are disabled. In visualisations mode it runs the
    ''' Excel macro "SelectVisualisationControl" with the item's id and selects a cell of the range.
    ''' Otherwise highlightObjects chooses between HighlightDataObjects and HighlightRange, which
    ''' selects and scrolls. The edit buttons are enabled whenever a range was found.
    ''' </summary>
    Private Sub HighlightNameInfo(ByVal highlightObjects As Boolean, ByVal item As NameInfo)
        If item IsNot Nothing Then
            Dim manager As New NameManager(item.UniqueId, ExcelProviders.Application.ActiveSheet)
            ' Only try to get the destination range once.
            Dim destination As IRange = manager.GetDestinationRange()
            If destination IsNot Nothing Then
                If Mode = ObjectManagerMode.Visualisations Then
                    ExcelProviders.Application.Run("SelectVisualisationControl", item.UniqueId)
                    manager.GetDestinationRange().Cells(1, -1).Select()
                Else
                    If highlightObjects Then
                        HighlightDataObjects(destination.Worksheet, manager.UniqueId)
                    Else
                        HighlightRange(destination)
                    End If
                End If
                EnableEditButtons(item)
            Else
                DisableEditButtons()
            End If
        Else
            DisableEditButtons()
        End If
    End Sub

    ''' <summary>
    ''' Tries each enabled type-to-name conversion map for the item's source object name in order.
    ''' Each map's target list is looked up by map.To, and a connection is built from the item's
    ''' worksheet arguments. The first target whose connection provider appears in the parent
    ''' upgrade's supported providers is returned. For example, if the first map's provider is not
    ''' listed and the second's is, the second map's list wins. Nothing is returned when no map
    ''' qualifies, and MigrateObjects then traces and skips the item.
    ''' </summary>
    Private Function GetMigrationObject(ByVal nameInfo As NameInfo) As XDIFObjectBase
        For Each map In IEnumerable_OfIWorkbookUpgrade.GetEnabledConversionMapsByType(ConfigurationManager.Instance.WorkbookUpgrades, nameInfo.SourceObjectName, ConversionMapType.TypeToName)
            Dim ob As XDIFObjectBase = ConfigurationManager.Instance.Lists(map.To)
            If ob IsNot Nothing Then
                Dim args = CreateObjectArguments(nameInfo.UniqueId)
                Dim connection As Connection = ConnectionManager.GetConnection(ob, args)
                ' check the data provider is compatible (the to xx map exists for this provider, at this point)
                If map.GetParent(Of IWorkbookUpgrade)().SupportedDataProviders.Contains(connection.DataProviderName) Then
                    Return ob
                End If
            End If
        Next map
        Return Nothing
    End Function

#End Region

#Region " Private Instance Event Handlers "

    ''' <summary>
    ''' Clearing the shared field lets Instance create a fresh form the next time it is used.
    ''' </summary>
    Private Sub ObjectManager_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        ' Release instance of dialog so that it can be garbage collected.
        _instance = Nothing
    End Sub

    ''' <summary>
    ''' The order matters here. Excel's active cell, sheet and window are captured before anything
    ''' changes the selection. Menus are then set up for the mode, and the initial highlight runs
    ''' before the asynchronous bind starts.
    ''' </summary>
    Private Sub ListManager_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Feature 2855 - Event Manager  - Executing certain Insight functions relating to data objects/ranges within an event procedure that is
        'triggered by something occurring inside an Insight function is reliant on the ThreadContext object.
        XDIFMsgBox.ShowOnThread = Thread.CurrentThread

        ' We need to set these at the point the form loads.
        _activeCell = ExcelProviders.Application.ActiveCell
        _activeWorksheet = ExcelProviders.Application.ActiveSheet
        _activeWindow = ExcelProviders.Application.ActiveWindow

        ' Prevents the user from shrinking the dialog below its designed size.
        MinimumSize = Size

        Dim listsAndTables As Boolean = Mode = ObjectManagerMode.ListsAndTables

        ' Each insert entry appears only in lists-and-tables mode, and only when at least one
        ' category of its kind is configured.
        InsertListAsColumnToolStripMenuItem.Visible = listsAndTables AndAlso
                                            CategoryManager.GetListCategories(ListMenuType.Column).Count > 0
        InsertListAsRowToolStripMenuItem.Visible = listsAndTables AndAlso
                                                   CategoryManager.GetListCategories(ListMenuType.Row).Count > 0
        InsertListIntoCellToolStripMenuItem.Visible = listsAndTables AndAlso
                                                      CategoryManager.GetListCategories(ListMenuType.SingleCell).Count > 0
        InsertTableToolStripMenuItem.Visible = listsAndTables AndAlso
                                               CategoryManager.GetTableCategories().Count > 0
        InsertVisualisationToolStripMenuItem.Visible = Mode = ObjectManagerMode.Visualisations

        Dim pivotsVisible As Boolean = listsAndTables AndAlso CategoryManager.GetPivotTableCategories(ListMenuType.
                                                                                                     PivotTable).Count > 0
        PivotSeparator1.Visible = pivotsVisible
        InsertPivotTableToolStripMenuItem.Visible = pivotsVisible
        InsertTabularPivotTableToolStripMenuItem.Visible = pivotsVisible

        ' The filter entries use And, which does not short-circuit, so both the list count and the
        ' table count are evaluated even in visualisations mode.
        AllLists.Visible = (Mode = ObjectManagerMode.ListsAndTables) And ListManager.Lists.Count > 0
        AllTables.Visible = (Mode = ObjectManagerMode.ListsAndTables) And TableManager.Tables.Count > 0


        Dim stateManager As New ExcelStateManager()


        ' Highlight current range for initial selection.
        HighlightCurrentRange(False)

        ' Binding only starts when SetToManual reports success. If it does not, the form stays
        ' enabled and no data is loaded. The form is disabled after cleanup and re-enabled at the
        ' end of DatabindPrivate. RestoreFromManual sits in Finally so Excel's state is restored
        ' even if cleanup throws.
        If stateManager.SetToManual() Then
            Try

                CleanUpDataObjects(_activeWorksheet)

                Enabled = False
            Finally
                stateManager.RestoreFromManual()
            End Try

            ' Binding runs on the thread pool. DatabindAndRefresh and Databind marshal every Excel
            ' and UI access back through Invoke.
            Dim t As Tasks.Task = Tasks.Task.Run(Sub() DatabindAndRefresh())

            t.ContinueWith(
                Sub(tf As Tasks.Task)
                    ' The continuation runs only when the task faulted. InnerException unwraps the
                    ' AggregateException. The error is shown to the user if the form is still
                    ' visible, and otherwise written to the trace.
                    If tf.Exception IsNot Nothing Then
                        If Visible Then
                            XDIFMsgBox.ShowEx(tf.Exception.InnerException)
                        Else
                            Trace.WriteLine(tf.Exception.InnerException.ToString, "Error")
                        End If
                    End If
                End Sub, Tasks.TaskContinuationOptions.OnlyOnFaulted)
        End If

    End Sub

    ''' <summary>
    ''' After binding, the worksheet captured at load is reactivated on the UI thread. The
    ''' IsHandleCreated check stops Invoke from throwing if the form was closed while binding was
    ''' still running.
    ''' </summary>
    Private Sub DatabindAndRefresh()
        If Not Databind() Then
            Close()
        End If

        'This is required to ensure that the user does not end up in an area of the workbook
        'that is not visible. Because the data binding is always done the threadpool thread
        'due to other operations performed during the binding, we need to do this on the main UI thread.
        ' Set worksheet back to original
        If IsHandleCreated Then
            Invoke(New Action(Sub() _activeWorksheet.Activate()))
        End If

    End Sub

    Private Sub CleanUpDataObjects(ByVal worksheet As IWorksheet)
        NameManager.CleanUpNames(worksheet)
    End Sub

    ''' <summary>
    ''' Maps the filter key to getItems arguments. "AllLists" keeps items whose source implements
    ''' IList, "AllTables" keeps ITable, and "AllErrors" keeps only invalid items. "AllItems", an
    ''' empty key or any other key keeps every item for the current mode.
    ''' </summary>
    Private Function GetNameInfos(ByVal application As IApplication) As NameInfoCollection
        Select Case _filterSelected

            Case "AllItems"
                Return getItems(False, Nothing, application)
            Case "AllLists"
                Return getItems(False, GetType(IList), application)
            Case "AllTables"
                Return getItems(False, GetType(ITable), application)
            Case "AllErrors"
                Return getItems(True, Nothing, application)
            Case Else
                Return getItems(False, Nothing, application)

        End Select
    End Function

    ''' <summary>
    ''' Uses two Invoke calls. The first gathers items on the form's UI thread through a new
    ''' ExcelDna COM application wrapper, which is disposed after the call. The second hands the
    ''' collection to DatabindPrivate. Invoke blocks a caller on another thread until the delegate
    ''' has run, so nameInfoCollection is filled before the second call.
    ''' </summary>
    Private Function Databind() As Boolean

        Dim nameInfoCollection As New NameInfoCollection

        ' READ THIS IMPORTANT WARNING!
        ' *************************************************************
        ' Accessing Excel from anything other than the main
        ' UI thread can cause flakey behavior and unexpected
        ' results. For this reason the we have implemented a background
        ' UI thread context. If you affect the UI of Excel or
        ' control Excel objects you are required to run this
        ' on the background UI thread.

        ' In this instance as long as we are using ExcelDna to get the UI thread context
        ' this will always run on the main UI thread.

        Invoke(
            Sub()
                ' Use default application, which allows us to pass in our background context.
                ' This is necessary, because we are not on the main UI thread.
                Using app As ExcelDnaCOMProvider.Application = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.
                                                                                                       ExcelDnaUtil.
                                                                                                       Application)
                    ' Visualisations mode ignores the filter key and lists items that are
                    ' visualisations, either through their source object's interfaces or through
                    ' their object type.
                    If Mode = ObjectManagerMode.Visualisations Then
                        nameInfoCollection = getItems(False, GetType(IVisualisation), app)
                    Else
                        nameInfoCollection = GetNameInfos(app)

                    End If
                End Using
            End Sub)

        ' Skips binding when the window handle is gone, for example after the form closed
        ' mid-bind.
        If Me.IsHandleCreated Then
            Invoke(New Action(Of NameInfoCollection)(AddressOf DatabindPrivate), nameInfoCollection)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Selects the first row whose range, resolved on the loaded worksheet, matches the active cell
    ''' in RangeManager.RangeInRange. The index is advanced for every item, including ones whose
    ''' address throws, so it stays equal to the item's position in the collection. For example, if
    ''' the third item contains the active cell, selectedIndex becomes 2. With no match, row 0 is
    ''' selected.
    ''' </summary>
    Private Sub DatabindPrivate(ByVal nameInfoCollection As NameInfoCollection)
        Dim index As Integer = 0
        Dim selectedIndex As Integer = 0

        ' Select the row that contains the active cell.
        For Each ni As NameInfo In nameInfoCollection
            Try
                If RangeManager.RangeInRange(_activeWorksheet.Range(ni.Address), _activeCell) Then
                    selectedIndex = index
                    _loadedRowIndex = index
                    Exit For
                End If
            Catch ex As Exception
                ' Ignore names whose address cannot be resolved.
            End Try
            index += 1
        Next

        ' Suspending binding while the data source is swapped makes any CurrentChanged raised
        ' meanwhile only toggle the buttons. Setting Position after ResumeBinding then drives the
        ' normal highlight for the chosen row.
        NameInfoCollectionBindingSource.SuspendBinding()
        NameInfoCollectionBindingSource.DataSource = nameInfoCollection
        NameInfoCollectionDataGridView.DataSource = NameInfoCollectionBindingSource
        NameInfoCollectionBindingSource.ResumeBinding()
        NameInfoCollectionBindingSource.Position = selectedIndex

        InitialiseWarningPanel(nameInfoCollection)

        ' Set by getItems when it returned early after ten items, so another Databind pass is
        ' started from here.
        If _partialyBound Then
            Databind()
        End If

        ' Re-enables the form that Load disabled before the asynchronous bind.
        Enabled = True
    End Sub

    ''' <summary>
    ''' The panel is shown only when enabled conversion maps exist, the list is not empty and at
    ''' least one item is invalid. The text comes from the configured "WorksheetWarning" message. If
    ''' that is missing or blank, a resource format filled with the product name is used. Inside
    ''' this branch the migrate button is always made visible, because the panel's visibility
    ''' already needs enabled maps. The button is enabled only when some map starts from one of the
    ''' listed source object names.
    ''' </summary>
    Private Sub InitialiseWarningPanel(ByVal nameInfoCollection As NameInfoCollection)
        With WarningPanel
            .Visible = IEnumerable_OfIWorkbookUpgrade.GetEnabledConversionMaps(ConfigurationManager.Instance.WorkbookUpgrades).
                Count > 0 AndAlso nameInfoCollection.Count > 0 AndAlso nameInfoCollection.Any(Function(ni) Not ni.IsValid)
        End With
        If WarningPanel.Visible Then
            Dim m = IEnumerable_OfIWorkbookUpgrade.FindMessage(ConfigurationManager.Instance.WorkbookUpgrades, "WorksheetWarning")
            Dim warningMessage As String = If(m Is Nothing, Nothing, m.Text)
            If String.IsNullOrWhiteSpace(warningMessage) Then
                Dim messageFormat As String = ResourceHelper.GetString("Messages\ListsAndTables", "List_and_Table_Banner_Default_Warning")
                warningMessage = String.Format(messageFormat, AppSettingshelpers.ProductName)
            End If
            WarningLinkLabel.Text = warningMessage
            WarningLinkLabel.LinkBehavior = LinkBehavior.SystemDefault
            MigrateButton.Visible = IEnumerable_OfIWorkbookUpgrade.GetEnabledConversionMaps(ConfigurationManager.Instance.WorkbookUpgrades).Count > 0
            MigrateButton.Enabled = IEnumerable_OfIWorkbookUpgrade.EnabledConversionMapExistsFromSources(ConfigurationManager.Instance.WorkbookUpgrades, nameInfoCollection.Select(Function(ni) ni.SourceObjectName).ToArray())
        End If
    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButton.Click
        Close()
    End Sub

    ''' <summary>
    ''' In visualisations mode, the macro is given a string built from a random number and
    ''' "UnHighlight" in place of an item id. In lists-and-tables mode, the worksheet from load is
    ''' reactivated. The message-box thread that Load replaced is then restored.
    ''' </summary>
    Private Sub ObjectManager_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed

        ' unhighlight visualisation on close
        If Mode = ObjectManagerMode.Visualisations Then
            Dim rndStr As Object = New Random().Next() & "UnHighlight"
            ExcelProviders.Application.Run("SelectVisualisationControl", rndStr)
        End If

        If Mode = ObjectManagerMode.ListsAndTables Then
            _activeWorksheet.Activate()
        End If

        ' IMPORTANT: We need to switch off the background UI thread context that was
        ' started when we opened this form so add-in code can work as expected.
        XDIFMsgBox.ShowOnThread = BackgroundUIAppContext.BackgroundUIThread

    End Sub

    ''' <summary>
    ''' Reads the suspended state before anything else. While binding is suspended, only the buttons
    ''' are updated and Excel is not touched, which keeps the filter handlers and DatabindPrivate
    ''' from selecting ranges mid-swap. Calls made off the UI thread are ignored.
    ''' </summary>
    Private Sub NameInfoCollectionBindingSource_CurrentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles NameInfoCollectionBindingSource.CurrentChanged

        ' Detect binding change
        Dim bindingSuspended As Boolean = NameInfoCollectionBindingSource.IsBindingSuspended

        ' only update ui on ui thread
        If InvokeRequired Then
            Exit Sub
        End If

        Dim item As NameInfo = NameInfoCollectionBindingSource.Current()

        If bindingSuspended Then
            If item Is Nothing Then
                DisableEditButtons()
            Else
                EnableEditButtons(item)
            End If
            Exit Sub
        End If


        ' For a valid item, data objects are highlighted first. The range is then always selected
        ' through HighlightCurrentRange(False). All of this runs on the loaded worksheet in manual
        ' state, and Finally restores Excel and resumes binding if it is still suspended.
        Dim stateManager As New ExcelStateManager()
        Try
            _activeWorksheet.Activate()
            stateManager.ChangeCalculationMode = False
            stateManager.SetToManual()
            If item IsNot Nothing AndAlso item.IsValid Then
                HighlightCurrentRange(True)
            End If
            HighlightCurrentRange(False)
        Finally
            stateManager.RestoreFromManual()
            If NameInfoCollectionBindingSource.IsBindingSuspended Then
                NameInfoCollectionBindingSource.ResumeBinding()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Edit needs a valid item. Reset needs a valid key list. Choose-columns is visible only when
    ''' the source object supports query editing. Delete is enabled for any item, including invalid
    ''' ones.
    ''' </summary>
    Private Sub EnableEditButtons(ByVal item As NameInfo)
        EditButton.Enabled = item.IsValid

        If item.IsValid Then
            ResetButton.Enabled = item.ObjectType = XDIFObjectType.KeyList
        Else
            ResetButton.Enabled = False

        End If

        ChooseColumns.Visible = item.SourceObject IsNot Nothing AndAlso item.SourceObject.IsQueryEditPossible
        DeleteButton.Enabled = True

    End Sub

    ''' <summary>
    ''' Choose-columns visibility is not changed here and keeps its last value.
    ''' </summary>
    Private Sub DisableEditButtons()
        EditButton.Enabled = False
        ResetButton.Enabled = False
        DeleteButton.Enabled = False
    End Sub

    ''' <summary>
    ''' The position is captured before editing options and restored after the rebind, so the same
    ''' row stays selected even though the rebind selects by active cell.
    ''' </summary>
    Private Sub EditItemOptions()
        ' By selecting the current name in name manager during the edit process we
        ' invalidated the binding manager and either forced a exception or flicker in the UI.
        ' By capturing the Position we get around this.
        Dim position As Integer = NameInfoCollectionBindingSource.Position

        MenuItems.XDIFMenuEditOptionsActiveList()

        Databind()
        NameInfoCollectionBindingSource.Position = position

    End Sub

    ''' <summary>
    ''' Turns screen updating on so the user can see the edit dialogs. Excel stays in manual state
    ''' until the edit callback finishes. The data object is taken from the active cell, or from the
    ''' selected item's name when the cell has none.
    ''' </summary>
    Private Sub EditItem()

        Dim stateManager As New ExcelStateManager()
        ExcelProviders.Application.ScreenUpdating = True
        stateManager.SetToManual()
        Try
        Dim item As NameInfo = NameInfoCollectionBindingSource.Current()

        Dim position = NameInfoCollectionBindingSource.Position

        Dim activeCell = ExcelProviders.Application.ActiveCell

        Dim dataObj As DataObject = RangeHelpers.GetDataObject(activeCell)

        If dataObj Is Nothing Then
            Using manager As New NameManager(item.UniqueId, ExcelProviders.Application)
                dataObj = manager.GetDataObject()
            End Using
        End If

        ' Passed to the update functions and run when editing ends. It re-highlights, rebinds
        ' unless the result is "Cancel", restores the row position for non-visualisations and
        ' refreshes the grid bindings. It always restores Excel state and shows the form again.
        Dim action As New Action(Of String)(Sub(result)
                                                Try

                                                    HighlightCurrentRange(True)
                                                    If result <> "Cancel" Then
                                                        Databind()
                                                    End If
                                                    If dataObj.ObjectType <> XDIFObjectType.Visualisation Then

                                                        Dim worksheet = ExcelProviders.Application.ActiveSheet
                                                        NameInfoCollectionBindingSource.Position = position
                                                    End If

                                                    If Mode <> ObjectManagerMode.Visualisations Then
                                                        NameInfoCollectionBindingSource.ResetBindings(False)
                                                    End If

                                                Catch ex As Exception


                                                    XDIFMsgBox.ShowEx(ex)
                                                Finally
                                                    stateManager.RestoreFromManual()
                                                    ShowForm()
                                                End Try
                                            End Sub)
        ' List kinds go to UpdateList, tables to UpdateTable and pivot or cube tables to
        ' UpdatePivotTable. Validation lists first select their destination range. Visualisations
        ' and unknown types throw NotImplementedException.
        Select Case dataObj.ObjectType

            Case XDIFObjectType.List, XDIFObjectType.KeyList, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList
                ListAndTableFunctions.UpdateList(CType(dataObj, DataList), ExcelProviders.Application, action)

            Case XDIFObjectType.Table
                ListAndTableFunctions.UpdateTable(CType(dataObj, DataTable), action)

            Case XDIFObjectType.ValidationList
                NameManager.GetDestinationRange(dataObj.UniqueId, ExcelProviders.Application).Select()
                ListAndTableFunctions.UpdateValidationList(dataObj, action)

            Case XDIFObjectType.Visualisation
                Throw New NotImplementedException

            Case XDIFObjectType.PivotTable, XDIFObjectType.CubeTable
                ListAndTableFunctions.UpdatePivotTable(CType(dataObj, PivotTable), action)


            Case Else
                Throw New NotImplementedException
        End Select
        Catch ex As Exception
            ' Covers failures raised before the callback takes over restoring Excel state. Callers
            ' show the error and bring the form back.
            stateManager.RestoreFromManual()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Only valid items can be edited this way. The form is made transparent before editing, and on
    ''' success the edit callback restores it.
    ''' </summary>
    Private Sub NameInfoCollectionDataGridView_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles NameInfoCollectionDataGridView.CellDoubleClick
        Try
            If NameInfoCollectionBindingSource.Current IsNot Nothing AndAlso
                CType(NameInfoCollectionBindingSource.Current(), NameInfo).IsValid Then
                HideForm()

                EditItem()

            End If

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
            ShowForm()
        End Try
    End Sub

    ''' <summary>
    ''' After deleting and rebinding, an empty list disables the edit buttons even if the delete
    ''' failed.
    ''' </summary>
    Private Sub ClearButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteButton.Click
        Try
            ListAndTableFunctions.DeleteActiveObject(Me)
            Databind()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally

            If NameInfoCollectionBindingSource.Count = 0 Then
                DisableEditButtons()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' If the active cell lies inside the target, it is remembered and reactivated after the whole
    ''' range is selected, so the user's cell stays active within the selection. The worksheet is
    ''' switched when its name differs from the loaded sheet. The reactivation happens only if the
    ''' remembered cell's sheet is the one now active.
    ''' </summary>
    Friend Shared Sub HighlightRange(ByVal destinationRange As IRange)

        If destinationRange Is Nothing Then
            Exit Sub
        End If

        Dim containingCell As IRange = Nothing
        Dim application = ExcelProviders.Application
        _activeCell = application.ActiveCell
        If RangeManager.RangeInRange(_activeCell, destinationRange) Then
            containingCell = _activeCell
        End If

        If _activeWorksheet.Name <> destinationRange.Worksheet.Name Then
            destinationRange.Worksheet.Select(True)
        End If

        ScrollWorksheet(destinationRange)

        ' Select the name
        destinationRange.Select()

        If containingCell IsNot Nothing Then
            If containingCell.Worksheet.Name = ExcelProviders.Application.ActiveSheet.Name Then
                containingCell.Activate()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Scrolls only when no part of the target is visible in the active window, and leaves a margin
    ''' of two rows and two columns above and to the left. For example, a target at row 10, column 5
    ''' gives ScrollRow 8 and ScrollColumn 3. A target starting in row 2 gets no row margin, so the
    ''' scroll row never falls below 1.
    ''' </summary>
    Private Shared Sub ScrollWorksheet(ByVal target As IRange)

        Dim activeWindow As IWindow = ExcelProviders.Application.ActiveWindow

        Dim intersection As IRange =
            ExcelProviders.Application.Intersect(activeWindow.VisibleRange, target)

        If intersection Is Nothing Then

            Dim rowDelta As Integer = 2
            Dim columnDelta As Integer = 2


            If target.RowFirst < 3 Then
                rowDelta = 0
            End If

            If target.ColumnFirst < 3 Then
                columnDelta = 0
            End If
            activeWindow.ScrollRow = target.RowFirst - rowDelta
            activeWindow.ScrollColumn = target.ColumnFirst - columnDelta

        End If

    End Sub


    ''' <summary>
    ''' Restyles only data rows bound to a NameInfoCollection. Valid rows, and rows already marked
    ''' with the migration-complete suffix, keep the default style.
    ''' </summary>
    Private Sub NameInfoCollectionDataGridView_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles NameInfoCollectionDataGridView.CellFormatting
        If Not TypeOf NameInfoCollectionBindingSource.DataSource Is NameInfoCollection OrElse e.RowIndex < 0 Then
            Exit Sub
        End If


        Dim row As NameInfo = DirectCast(NameInfoCollectionBindingSource.DataSource, NameInfoCollection)(e.RowIndex)

        If row.IsValid OrElse row.UserDefinedName.EndsWith(ResourceHelper.GetString("Messages\ListsAndTables", "Migration_Item_Complete_Suffix")) Then
            Exit Sub
        End If

        ' does an upgrade map exist for this name?
        Dim upgradeExists As Boolean =
            IEnumerable_OfIWorkbookUpgrade.EnabledConversionMapExistsFromSource(ConfigurationManager.Instance.WorkbookUpgrades, row.SourceObjectName)

        With e.CellStyle
            ' Invalid rows are red. During migration, rows above the current position that have an
            ' upgrade map turn black as already processed. Outside migration, the selected row
            ' uses a red background with text in the grid's background colour.
            .ForeColor = Color.Red

            If MigrationInProgress Then
                If e.RowIndex < NameInfoCollectionBindingSource.Position Then
                    If upgradeExists Then
                        .ForeColor = Color.Black
                    End If
                End If
            Else

                .SelectionForeColor = NameInfoCollectionDataGridView.BackgroundColor
                .SelectionBackColor = Color.Red
            End If

        End With

        ' flag rows that cannot be migrated

        If IEnumerable_OfIWorkbookUpgrade.GetEnabledConversionMaps(ConfigurationManager.Instance.WorkbookUpgrades).Count > 0 AndAlso
            Not upgradeExists Then
            ' Puts an error marker on column index 1 when upgrades are configured but none starts
            ' from this row's source object.
            NameInfoCollectionDataGridView.Rows(e.RowIndex).Cells(1).ErrorText = "Migration unavailble"
        End If


    End Sub


#End Region

#Region " Methods "

    ''' <summary>
    ''' Opens the filter menu just below the button, unless it is already open.
    ''' </summary>
    Private Sub FilterButton_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles FilterButton.Click
        If Not FilterContextMenuStrip.Visible Then
            FilterContextMenuStrip.Show(FilterButton, New Point(0, FilterButton.Height))
        End If
    End Sub

    ''' <summary>
    ''' These overloads default to no error filter, no type filter and the shared Excel application.
    ''' </summary>
    Private Function getItems() As NameInfoCollection

        Return getItems(False)
    End Function
    Private Function getItems(ByVal onlyWithErrors As Boolean) As NameInfoCollection

        Return getItems(onlyWithErrors, Nothing)
    End Function

    Private Function getItems(ByVal type As Type) As NameInfoCollection

        Return getItems(False, type)
    End Function

    Private Function getItems(ByVal onlyWithErrors As Boolean, ByVal type As Type) As NameInfoCollection
        Return getItems(onlyWithErrors, type, ExcelProviders.Application)
    End Function

    ''' <summary>
    ''' Walks the names on the given application's active sheet. onlyWithErrors keeps invalid items
    ''' only. A type keeps items whose source object implements that interface, plus
    ''' visualisation-type items in visualisations mode. With no type, an item without a source
    ''' object is kept by its object type for the mode, and one with a source object is kept by
    ''' IListTableBase or IVisualisation.
    ''' </summary>
    Private Function getItems(ByVal onlyWithErrors As Boolean, ByVal type As Type, ByVal application As IApplication) As _
        NameInfoCollection



        Dim items As New NameInfoCollection

        Dim worksheet = application.ActiveSheet

        Dim nie As New NameInfoEnumerator(worksheet)

        For Each nameInfo In nie

            Dim includeNameInfo As Boolean = False

            If Not onlyWithErrors OrElse Not nameInfo.IsValid Then

                If type IsNot Nothing Then
                    ' GetInterfaces returns only interfaces, so this matches only when type is an
                    ' interface the source object implements.
                    includeNameInfo = (nameInfo.SourceObject IsNot Nothing AndAlso
                                       Array.IndexOf(nameInfo.SourceObject.GetType().GetInterfaces(), type) > -1) OrElse
                                      (Mode = ObjectManagerMode.Visualisations AndAlso
                                       (nameInfo.ObjectType = XDIFObjectType.Visualisation OrElse nameInfo.ObjectType =
                                        XDIFObjectType.CustomVisualisation))

                Else
                    If nameInfo.SourceObject Is Nothing Then
                        If Mode = ObjectManagerMode.ListsAndTables Then
                            ' In lists-and-tables mode, source-less items are kept unless they are
                            ' plain visualisations.
                            includeNameInfo = nameInfo.ObjectType <> XDIFObjectType.Visualisation
                        Else
                            includeNameInfo = nameInfo.ObjectType = XDIFObjectType.Visualisation OrElse
                                              nameInfo.ObjectType = XDIFObjectType.CustomVisualisation
                        End If

                    Else

                        If Mode = ObjectManagerMode.ListsAndTables Then
                            includeNameInfo = TypeOf nameInfo.SourceObject Is IListTableBase
                        Else
                            includeNameInfo = TypeOf nameInfo.SourceObject Is IVisualisation
                        End If
                    End If


                End If

            End If

            ' Finally, does name refer to object or unpublished query?
            If includeNameInfo Then
                items.Add(nameInfo)

                ' Do a partial bind if called off the main thread
                If items.Count >= 10 AndAlso Thread.CurrentThread.ManagedThreadId > 1 Then
                    _partialyBound = True
                    Return items
                End If
            End If

            ' A little extra protection so that we survive form close.
            If IsDisposed Then
                Return items

            End If

        Next

        ' Reached only when enumeration completes, which ends the repeated partial binds.
        _partialyBound = False

        Return items


    End Function

    ''' <summary>
    ''' This handler and the three after it follow the same pattern. The filter key is set first so
    ''' later rebinds keep the filter. Menu checks are made exclusive. The data source is swapped
    ''' with binding suspended, so CurrentChanged only toggles buttons. Data objects are then
    ''' highlighted, and Finally restores Excel state and resumes binding.
    ''' </summary>
    Private Sub AllItems_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AllItems.Click
        Dim stateManager As New ExcelStateManager
        stateManager.ChangeCalculationMode = False
        Try
            _filterSelected = "AllItems"
            stateManager.SetToManual()
            AllItems.Checked = True
            AllLists.Checked = False
            AllTables.Checked = False
            AllErrors.Checked = False
            NameInfoCollectionBindingSource.SuspendBinding()
            Dim items As NameInfoCollection = getItems()
            NameInfoCollectionBindingSource.DataSource = items
            NameInfoCollectionDataGridView.Refresh()
            ' If we are hightlighting a list the filter will be out of sync
            HighlightCurrentRange(True)
        Finally
            stateManager.RestoreFromManual()
            NameInfoCollectionBindingSource.ResumeBinding()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps items whose source object implements IList.
    ''' </summary>
    Private Sub AllLists_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AllLists.Click
        Dim stateManager As New ExcelStateManager
        stateManager.ChangeCalculationMode = False
        Try
            _filterSelected = "AllLists"

            stateManager.SetToManual()
            AllItems.Checked = False
            AllLists.Checked = True
            AllTables.Checked = False
            AllErrors.Checked = False
            NameInfoCollectionBindingSource.SuspendBinding()

            Dim items As NameInfoCollection = getItems(GetType(IList))
            NameInfoCollectionBindingSource.DataSource = items
            NameInfoCollectionDataGridView.Refresh()
            HighlightCurrentRange(True)
        Finally
            stateManager.RestoreFromManual()
            NameInfoCollectionBindingSource.ResumeBinding()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps items whose source object implements ITable.
    ''' </summary>
    Private Sub AllTables_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AllTables.Click


        Dim stateManager As New ExcelStateManager
        stateManager.ChangeCalculationMode = False
        Try
            _filterSelected = "AllTables"

            stateManager.SetToManual()
            AllItems.Checked = False
            AllLists.Checked = False
            AllTables.Checked = True
            AllErrors.Checked = False

            NameInfoCollectionBindingSource.SuspendBinding()

            Dim items As NameInfoCollection = getItems(GetType(ITable))
            NameInfoCollectionBindingSource.DataSource = items
            NameInfoCollectionDataGridView.Refresh()
            HighlightCurrentRange(True)
        Finally
            stateManager.RestoreFromManual()
            NameInfoCollectionBindingSource.ResumeBinding()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only invalid items for the current mode.
    ''' </summary>
    Private Sub AllErrors_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AllErrors.Click

        Dim stateManager As New ExcelStateManager
        stateManager.ChangeCalculationMode = False
        Try
            _filterSelected = "AllErrors"
            stateManager.SetToManual()
            AllItems.Checked = False
            AllLists.Checked = False
            AllTables.Checked = False
            AllErrors.Checked = True
            NameInfoCollectionBindingSource.SuspendBinding()
            Dim items As NameInfoCollection = getItems(True)
            NameInfoCollectionBindingSource.DataSource = items
            NameInfoCollectionDataGridView.Refresh()
            ' Remove the visualisation highlight when nothing is listed
            If Not Mode = ObjectManagerMode.ListsAndTables Then
                ' When nothing is listed in visualisations mode, the macro gets a random string in
                ' place of an id, as on close.
                If Mode = ObjectManagerMode.Visualisations Then
                    If items.Count = 0 Then
                        Dim rndStr As Object = New Random().Next() & "UnHighlight"
                        ExcelProviders.Application.Run("SelectVisualisationControl", rndStr)
                    End If
                End If
            End If
            HighlightCurrentRange(True)
        Finally
            stateManager.RestoreFromManual()
            NameInfoCollectionBindingSource.ResumeBinding()
        End Try
    End Sub

    ''' <summary>
    ''' Shared by every insert entry and dispatched on the clicked item's Tag. The form is made
    ''' transparent while Excel prompts for a range, defaulting to the active cell's absolute A1
    ''' address. The off-sheet message names the mode from GetModeText.
    ''' </summary>
    Private Sub AddButtonToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles InsertPivotTableToolStripMenuItem.Click, InsertListAsRowToolStripMenuItem.Click,
                InsertListAsColumnToolStripMenuItem.Click, InsertListIntoCellToolStripMenuItem.Click,
                InsertTabularPivotTableToolStripMenuItem.Click, InsertVisualisationToolStripMenuItem.Click,
                InsertTableToolStripMenuItem.Click
        Dim opacity = Me.Opacity
        Try

            Dim modeText = GetModeText()

            HideForm()
            ExcelProviders.Application.ScreenUpdating = True

            Dim range As IRange =
                    RangeInputBox.RangeInputBox(ExcelProviders.Application, ResourceHelper.GetString("InsightStrings", "Select_A_Range"),
                          ExcelProviders.Application.ActiveCell.Address(True, True,
                                  XlReferenceStyle.xlA1, False),
                          True,
                          String.Format(
                              "The range you have selected is not on the current worksheet. If you wish to insert on another sheet please switch to this sheet before entering the {0} manager.",
                              modeText))

            If range IsNot Nothing Then
                ' Visualisations are inserted over the whole selected range. The other tags select
                ' a single cell and insert: Column gives a key list, Row a list, Cell a validation
                ' list, Pivot a pivot table, TabularPivot a cube table and Table a table. Any
                ' other tag throws, and Catch reports it.
                If CType(sender, ToolStripMenuItem).Tag.ToString() = "Visualisation" Then
                    range.Select()
                    MenuItems.XDIFInsertVisualisation()
                Else
                    range.Cells(1, -1).Select()

                    Select Case CType(sender, ToolStripMenuItem).Tag.ToString()
                        Case "Column"
                            SharedCallbacks.InsertList(XDIFObjectType.KeyList)
                        Case "Row"
                            SharedCallbacks.InsertList(XDIFObjectType.List)
                        Case "Cell"
                            SharedCallbacks.InsertList(XDIFObjectType.ValidationList)
                        Case "Pivot"
                            SharedCallbacks.InsertList(XDIFObjectType.PivotTable)
                        Case "TabularPivot"
                            SharedCallbacks.InsertList(XDIFObjectType.CubeTable)
                        Case "Table"
                            SharedCallbacks.InsertTable()
                        Case Else
                            Throw New NotImplementedException
                    End Select
                End If
                ' Select the last item
                NameInfoCollectionBindingSource.Position = NameInfoCollectionBindingSource.Count - 1
            End If


        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            ' Always shows the form again without activating it and rebinds. Outside
            ' visualisations mode, it also refreshes the grid so the newly inserted name appears,
            ' and re-highlights.
            ShowForm(False)
            Databind()
            ' Userform adds and selects a name then calls the standard NewItem command.
            ' We need to refresh whole table to get newly inserted name
            If Mode <> ObjectManagerMode.Visualisations Then
                NameInfoCollectionBindingSource.ResetBindings(False)
                HighlightCurrentRange(True)
                ExcelProviders.Application.ScreenUpdating = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Supplies the noun for the off-sheet warning. Any mode other than visualisations gets the
    ''' lists text.
    ''' </summary>
    Private Function GetModeText() As String
        Dim result = "list and pivot"
        Select Case Mode
            Case ObjectManagerMode.ListsAndTables
                result = "list and pivot"
            Case ObjectManagerMode.Visualisations
                result = "visualisation"
        End Select

        Return result
    End Function


    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddButton.Click
        If Not AddContextMenuStrip.Visible Then
            AddContextMenuStrip.Show(AddButton, New Point(0, AddButton.Height))
        End If
    End Sub


    ''' <summary>
    ''' Any click moves the current row to the clicked row. A right-click places the context menu
    ''' relative to the grid: the widths of the columns left of the clicked one are added to e.X,
    ''' and the heights of rows 0 through the clicked row are added to e.Y. For example, clicking at
    ''' X 5 in column 2 with column widths 100 and 80 gives x = 185.
    ''' </summary>
    Private Sub NameInfoCollectionDataGridView_CellMouseClick(ByVal sender As Object,
                                                              ByVal e As DataGridViewCellMouseEventArgs) _
        Handles NameInfoCollectionDataGridView.CellMouseClick

        NameInfoCollectionBindingSource.Position = e.RowIndex

        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim x As Integer = e.X

            For i As Integer = 0 To e.ColumnIndex - 1
                x += NameInfoCollectionDataGridView.Columns(i).Width
            Next
            Dim y As Integer = e.Y

            For i As Integer = 0 To e.RowIndex
                y += NameInfoCollectionDataGridView.Rows(i).Height
            Next

            ' object menu options are not available for visualisations (as can be edited using builtin UI menu)
            If CType(NameInfoCollectionBindingSource.Current, NameInfo).SourceObject IsNot Nothing Then
                ' Items without a source object get no context menu.
                NameInfoContextMenuStrip.Show(NameInfoCollectionDataGridView, x, y)
            End If
        End If
    End Sub

    Private Sub RenameToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles RenameToolStripMenuItem.Click
        Dim ctlItem As NameInfo = NameInfoCollectionBindingSource.Current
        Dim p As Integer = NameInfoCollectionBindingSource.Position
        Dim newName As String = InputBox.Show("Rename", "Enter a new name for this " & XDIFObjectBase_GetTypeDescription.GetTypeDescription(ctlItem.SourceObject) & ".", ctlItem.UserDefinedName)
        ' Only a changed name is saved. The row position is restored after the rebind so the
        ' renamed item stays selected.
        If newName <> ctlItem.UserDefinedName Then
            Using stateManager As New ExcelStateManager
                stateManager.SetToManual()
                NameManager.SaveUserDefinedName(ctlItem.UniqueId, newName, ExcelProviders.Application)
                Databind()
                NameInfoCollectionBindingSource.Position = p
                ctlItem = NameInfoCollectionBindingSource.Current
                HighlightCurrentRange(True)
                stateManager.RestoreFromManual()
            End Using

        End If
    End Sub


    ''' <summary>
    ''' The confirmation text comes from the configured "MigrateObjects" message. Only a missing
    ''' message falls back to the default question. A yes migrates every item in the current data
    ''' source, and a no just shows the form again.
    ''' </summary>
    Private Sub MigrateObjectsOnConfirmation(ByVal workbook As IWorkbook)
        Dim message As String
        Dim m = IEnumerable_OfIWorkbookUpgrade.FindMessage(ConfigurationManager.Instance.WorkbookUpgrades, "MigrateObjects")
        message = If(m Is Nothing, Nothing, m.Text)
        If message Is Nothing Then

            message = "Are you sure you want to continue?"


        End If
        If (MessageBox.Show(message, AppSettingshelpers.ProductName, _
            MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.Yes) Then
            MigrateObjects(CType(NameInfoCollectionBindingSource.DataSource, NameInfoCollection), workbook)
        Else
            ShowForm()
        End If

    End Sub

    ''' <summary>
    ''' Turns workbook autosave off and flags migration as running. Each invalid item that has a
    ''' target list is migrated in order, with its row marked in progress and then complete. The
    ''' first failure stops the loop and starts a rollback through MigrateObjectOnError.
    ''' </summary>
    Private Sub MigrateObjects(ByVal nameInfos As NameInfoCollection, ByVal workbook As IWorkbook)
        Dim autosave As Boolean = workbook.AutoSaveOn
        Dim exception As Exception = Nothing
        Try

            ' Callback for each item. It shows the form and rebinds when the user cancelled or
            ' migration is no longer flagged.
            Dim returnAction As New Action(Of String)(Sub(result)

                                                          ShowForm()

                                                          If result = "Cancel" OrElse Not MigrationInProgress Then
                                                              Databind()
                                                          End If

                                                      End Sub)

            Cursor = Cursors.WaitCursor
            workbook.AutoSaveOn = False
            MigrationInProgress = True
            ShowMigrationStarted()


            ' For each selected item if is complete skip.
            ' if is not complete see if there is a query to upgrade. 
            ' If is start upgrade if is revert to macro level upgrade
            '    Apply macro upgrade and check for errors.
            '    If there is an error get confirmation from user
            '    Before rollback.
            Dim itemsInError =
                From ni As NameInfo In nameInfos
                Where Not ni.IsValid

            ' itemsInError is a deferred query, so Count and each indexed access enumerate
            ' nameInfos again, using current IsValid values.
            Dim incompleteItemsCount = itemsInError.Count
            Dim migrator As DataListBase = Nothing

            Dim currentItem As NameInfo = Nothing
            Dim allMigrated As Boolean = False
            For index As Integer = 0 To itemsInError.Count - 1
                currentItem = itemsInError(index)

                Dim target = GetMigrationObject(currentItem)
                If target IsNot Nothing Then
                    ShowMigrationItemInProgress(currentItem)
                    ' The object to migrate is read back from the item's destination range in the
                    ' given workbook, as a DataListBase.
                    migrator = CType(RangeHelpers.GetDataObject(NameManager.GetDestinationRange(currentItem.UniqueId, workbook.Application)), DataListBase)

                    Dim stateManager As New ExcelStateManager
                    Try
                        stateManager.SetToManual()
                        ListAndTableFunctions.MigrateObject(migrator, currentItem.SourceObjectName, target, returnAction)
                    Catch ex As Exception
                        exception = ex
                        ' Records whether the failing item was the last one. For example, with
                        ' three items in error, a failure at index 2 gives True and a failure at
                        ' index 0 gives False. The rollback callback uses this to choose the final
                        ' message.
                        allMigrated = index = incompleteItemsCount - 1
                        Exit For
                    Finally
                        stateManager.RestoreFromManual()
                    End Try


                    ShowMigrationItemCompleteSuccess(currentItem)
                Else
                    ' Items without a usable conversion map are skipped and only traced.
                    Trace.WriteLine(String.Format("Unable to 'Migrate' {0}. Conversion Map does not exist.", currentItem.UserDefinedName))
                End If
            Next

            If exception IsNot Nothing Then
                XDIFMsgBox.ShowEx(exception)
                ' Assume something serious has gone wrong. Simply
                ' undo everything at this point.
                ' There is no need to wait for the data object to 
                ' release its resources, because we are going to
                ' undo everything.
                HideForm()

                ' Replaces the per-item callback for the rollback. It clears the migration flag
                ' and marks the failed item as cancelled or complete. It then reports overall
                ' success only when the item was complete and the failure was on the last item.
                returnAction = New Action(Of String)(Sub(result)

                                                         ShowForm()
                                                         MigrationInProgress = False

                                                         If result = "Cancel" Then
                                                             ShowMigrationItemCancelled(currentItem)

                                                             ShowMigrationCompleteError()
                                                         Else
                                                             ShowMigrationItemCompleteSuccess(currentItem)

                                                             If allMigrated Then
                                                                 ShowMigrationCompleteSuccess()
                                                             Else
                                                                 ShowMigrationCompleteError()
                                                             End If

                                                         End If

                                                     End Sub)

                ListAndTableFunctions.MigrateObjectOnError(migrator, returnAction)
            Else
                ShowMigrationCompleteSuccess()
            End If


        Finally

            Cursor = Cursors.Default
            ' The active cell is recaptured because migration changes the selection, and the next
            ' bind selects the row under it.
            _activeCell = workbook.Application.ActiveCell

            ' Autosave is switched back on only if it was on before migration started.
            If autosave Then
                workbook.AutoSaveOn = True
            End If

            ' There is not need to reset this if we hit an error.
            If exception Is Nothing Then
                MigrationInProgress = False
            End If

        End Try

    End Sub

    Private Sub ShowMigrationCompleteError()
        ShowMigrationComplete(ResourceHelper.GetString("Messages\ListsAndTables", "Migration_Complete_Error"),
                              MessageBoxIcon.Warning)
    End Sub

    Private Sub ShowMigrationCompleteSuccess()
        ShowMigrationComplete(ResourceHelper.GetString("Messages\ListsAndTables", "Migration_Complete"),
                              MessageBoxIcon.Information)
    End Sub


    ''' <summary>
    ''' Puts the message in the warning label and invalidates the grid so CellFormatting repaints
    ''' the row colours. It then shows a modal box and rebinds.
    ''' </summary>
    Private Sub ShowMigrationComplete(ByVal message As String, ByVal messageBoxIcon As MessageBoxIcon)
        WarningLinkLabel.Text = message
        NameInfoCollectionDataGridView.Invalidate()
        MessageBox.Show(message, AppSettingshelpers.ProductName, MessageBoxButtons.OK,
                        messageBoxIcon)
        Databind()
    End Sub

    Private Sub ShowMigrationItemCancelled(ByVal nameInfo As NameInfo)
        ShowMigrationItemComplete(nameInfo, ResourceHelper.GetString("Messages\ListsAndTables", "Migration_Item_Cancelled_Suffix"))
    End Sub

    ''' <summary>
    ''' Removes the in-progress suffix by length from the end of the name and appends the new
    ''' suffix. The name must still end with the suffix added by ShowMigrationItemInProgress. For
    ''' example, a five-character name plus a four-character suffix is cut back to its first five
    ''' characters before the new suffix is added.
    ''' </summary>
    Private Sub ShowMigrationItemComplete(ByVal nameInfo As NameInfo, ByVal itemSuffix As String)
        nameInfo.UserDefinedName = nameInfo.UserDefinedName.Remove(nameInfo.UserDefinedName.Length -
                                                                    ResourceHelper.GetString("Messages\ListsAndTables",
                                                                            "Migration_item_In_Progress_Suffix").Length)
        nameInfo.UserDefinedName += itemSuffix
        NameInfoCollectionDataGridView.Refresh()
    End Sub

    Private Sub ShowMigrationItemCompleteSuccess(ByVal nameInfo As NameInfo)
        ShowMigrationItemComplete(nameInfo, ResourceHelper.GetString("Messages\ListsAndTables", "Migration_Item_Complete_Suffix"))
    End Sub

    Private Sub ShowMigrationItemInProgress(ByVal nameInfo As NameInfo)
        ' Moving Position to the item drives its highlight and sets the row boundary
        ' CellFormatting uses for processed rows. If the item is not in the list, IndexOf gives
        ' -1.
        NameInfoCollectionBindingSource.Position = NameInfoCollectionBindingSource.List.IndexOf(nameInfo)
        nameInfo.UserDefinedName += ResourceHelper.GetString("Messages\ListsAndTables", "Migration_item_In_Progress_Suffix")
        NameInfoCollectionDataGridView.Refresh()
    End Sub

    Private Sub ShowMigrationStarted()

        ' Drawing is suspended around the label and button changes so the panel repaints once.
        ' Hiding the migrate button stops a second migration from being started.
        Control_Drawing.SuspendDrawing(WarningTableLayoutPanel)
        WarningLinkLabel.Text = ResourceHelper.GetString("Messages\ListsAndTables", "Migration_Started")
        WarningLinkLabel.LinkBehavior = LinkBehavior.NeverUnderline
        MigrateButton.Visible = False
        Control_Drawing.ResumeDrawing(WarningTableLayoutPanel)
    End Sub


    ''' <summary>
    ''' Create the argument collection for the object with the given unique id,
    ''' based on the user values stored for it on the active worksheet.
    ''' </summary>
    Private Function CreateObjectArguments(ByVal uniqueId As String) As IEnumerable(Of IArgument)
        ' Blank or whitespace ids are rejected as well as Nothing.
        If String.IsNullOrWhiteSpace(uniqueId) Then
            Throw New ArgumentNullException("uniqueId")
        End If

        ' User values are read from the worksheet captured at load, not from whatever sheet is
        ' active now, and the NameManager is disposed once the collection is built.
        Using manager As New NameManager(uniqueId, _activeWorksheet)
            Return _activeWorksheet.Application.
                CreateArgumentCollection(manager.GetUserValues())
        End Using

    End Function

    Private Sub ResetButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetButton.Click
        ListAndTableFunctions.ResetObject()
    End Sub

    Private Sub MigrateButton_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles MigrateButton.Click
        Try

            ' Shows a wait message in Excel's status bar for the whole migration. InsightException
            ' is swallowed without a message, other errors are shown, and the status bar is
            ' cleared in Finally.
            ExcelProviders.Application.StatusBar = ResourceHelper.GetString("StatusBar", "Please_Wait")

            MigrateObjectsOnConfirmation(ExcelProviders.Application.ActiveWorkbook)


        Catch ex As InsightException

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)

        Finally
            ExcelProviders.Application.StatusBar = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Unlike EditList, the form is always restored here, because editing options has no completion
    ''' callback.
    ''' </summary>
    Private Sub EditOption_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditOption.Click
        Try
            HideForm()
            EditItemOptions()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            ShowForm()
        End Try
    End Sub

    ''' <summary>
    ''' On success the edit callback restores the form, so ShowForm runs here only after an error.
    ''' </summary>
    Private Sub EditList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditList.Click
        Try
            HideForm()
            EditItem()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
            ShowForm()
        End Try
    End Sub

    Private Sub EditButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditButton.Click
        If Not EditContextStrip.Visible Then
            EditContextStrip.Show(EditButton, New Point(0, EditButton.Height))
        End If
    End Sub

    Private Sub HideForm()

        ' Saves the current opacity before clearing it. The window stays visible to WinForms, so
        ' IsShowing and Invoke keep working while it is transparent.
        _orginalOpacity = Opacity
        ' Detach the userform.
        Opacity = 0
    End Sub

    Private Sub ShowForm()
        ShowForm(True)
    End Sub

    Private Sub ShowForm(ByVal activate As Boolean)

        ' Restores the opacity saved by HideForm. Activation is optional, and the insert handler
        ' skips it.
        Opacity = _orginalOpacity
        ' Show the form again when finished.

        If activate Then
            Me.Activate()
        End If
    End Sub

    Private Sub ChooseColumns_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ChooseColumns.Click
        Try
            HideForm()
            Dim activeCell = ExcelProviders.Application.ActiveCell
            ' The data object at the active cell is edited as a DataListBase. Only when the update
            ' reports a change is the cell recaptured and the list rebound.
            If ListAndTableFunctions.UpdateListColumns(CType(RangeHelpers.GetDataObject(activeCell), DataListBase)) Then

                _activeCell = activeCell
                Databind()
            End If

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            ShowForm()
        End Try
    End Sub

#End Region

    Private Sub NameInfoCollectionDataGridView_CellToolTipTextNeeded(ByVal sender As Object, ByVal e As DataGridViewCellToolTipTextNeededEventArgs) Handles NameInfoCollectionDataGridView.CellToolTipTextNeeded
        ' Header cells have a row index of -1 and get no tooltip.
        If e.RowIndex <= -1 Then
            Exit Sub
        End If
        With CType(NameInfoCollectionBindingSource.DataSource, NameInfoCollection)(e.RowIndex)
            If .IsValid Then
                Exit Sub
            End If
            ' Invalid list kinds get the disabled-object message filled with "list", and table
            ' kinds with "table". Other types get no tooltip.
            Select Case .ObjectType
                Case XDIFObjectType.KeyList, XDIFObjectType.List, XDIFObjectType.
                    ValidationList, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList
                    e.ToolTipText = String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Disabled_Object"), "list")
                Case XDIFObjectType.Table, XDIFObjectType.PivotTable, XDIFObjectType.CubeTable
                    e.ToolTipText = String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Disabled_Object"), "table")
                Case Else
                    Exit Sub
            End Select
        End With
    End Sub

    Private Sub WarningLinkLabel_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles WarningLinkLabel.LinkClicked

        Dim m = IEnumerable_OfIWorkbookUpgrade.FindMessage(ConfigurationManager.Instance.WorkbookUpgrades, "WorksheetWarningExtended")
        ' The extended warning is shown only when the upgrade configuration provides a
        ' "WorksheetWarningExtended" message.
        If Not m Is Nothing Then
            MessageBox.Show(m.Text, AppSettingshelpers.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End If

    End Sub
End Class
End Namespace
