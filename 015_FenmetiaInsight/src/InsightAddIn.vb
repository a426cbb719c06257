' Hosts the Excel-DNA entry point of the add-in and the shared state behind its startup, refresh
' and shutdown. AutoOpen runs when Excel loads the add-in: it sets the culture, the providers, the
' crash handlers and the menu shown before activation. Activate later loads the configuration and
' checks the licence, then through ActivateLicensed builds menus and worksheet functions, hooks
' Excel events and starts the data engine; AfterActivated then runs workbook checks and the
' delayed refresh-on-open. Configuration file changes and developer-mode switches go through
' Reset, which reloads the managers and queues the rebuild macros. XDIFAsyncRefresh and
' ProcessObjects refresh queued objects and, recursively, the objects that depend on them, while
' Close tears down hooks, the data engine and tracing.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Threading
Imports Microsoft.VisualBasic.Logging
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Diagnostics
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Shell
Imports Fenmetia.Insight.Windows
Imports Fenmetia.Insight.Windows.ViewModels
Imports Fenmetia.XDIF
Imports Fenmetia.XDIF.Diagnostics

Namespace Fenmetia.Insight
  ''' <summary>
  ''' Every member except AutoOpen, AutoClose and DefaultErrorHandler is Shared, so all callers in
  ''' the Excel process see one add-in state; Excel-DNA creates the instance only to call the
  ''' IExcelAddIn entry points.
  ''' </summary>
  Public NotInheritable Class InsightAddIn
    Implements IExcelAddIn

    ''' <summary>
    ''' Set by BuildFunctions when a function fails to register and rethrown by ActivateLicensed
    ''' after it runs the BuildFunctions macro; BuildFunctions clears it at the start of each run,
    ''' so it reflects only the latest build.
    ''' </summary>
    Private Shared _buildFunctionException As Exception = Nothing
    ''' <summary>
    ''' Created once by EnableLogging and reused whenever logging is switched on again, so later
    ''' enables keep writing through the same listener and log folder.
    ''' </summary>
    Private Shared _fileLogTraceListener As FileLogTraceListener = Nothing

    Private Delegate Sub ApplicationRunDelegate(macro As String)


    ''' <summary>
    ''' Runs an Excel macro by name through the COM application; a COMException from the macro ends
    ''' quietly inside the queued callback, while any other exception type still propagates.
    ''' </summary>
    Private Shared RunMacro As Action(Of String) = Sub(functionName As String)
                                                     Try
                                                       ExcelProviders.Application.Run(functionName)
                                                     Catch ex As System.Runtime.InteropServices.COMException
                                                       'Handle COMExceptions by doing nothing
                                                     End Try
                                                   End Sub

    'Events
    Public Shared Event Activated(e As EventArgs)
    ''' <summary>
    ''' Raised by ActivateLicensed once every connection's parameters have been validated and
    ''' traced, before menus and functions are built.
    ''' </summary>
    Public Shared Event ConnectionsTested(e As EventArgs)

#Region "Instance Variables"
    ''' <summary>
    ''' Created by ActivateLicensed to fetch every connection's database model off the calling
    ''' thread; its DoWork handler is wired with Handles, so assigning a new worker to this
    ''' WithEvents field reattaches that handler automatically.
    ''' </summary>
    Private Shared WithEvents ensuresqlQueriesBackgroundWorker As BackgroundWorker

    ''' <summary>
    ''' Filled by VisualisationAddin on the first successful lookup; while the COM add-in cannot be
    ''' found it stays Nothing and is looked up again on the next read.
    ''' </summary>
    Private Shared _visualisationAddIn As ICOMAddin
    Private Shared _InsightRibbon As IRibbonUI
    Private Shared _IsActivated As Boolean
    ''' <summary>
    ''' True only while Activate runs its guarded section; its Finally clears it whether activation
    ''' succeeded or failed.
    ''' </summary>
    Friend Shared Property IsActivating As Boolean = False
    ''' <summary>
    ''' Set by Reset when reloading the managers fails after activation.
    ''' </summary>
    Friend Shared Property NeedsRestart As Boolean = False
    ''' <summary>
    ''' Set by ConfigurationManager_FileChanged just before it resets, and cleared by Reset when the
    ''' configuration itself cannot be reloaded.
    ''' </summary>
    Friend Shared Property NeedsReset As Boolean = False

    ''' <summary>
    ''' Traces under the namespace of MenuItems rather than this class's own.
    ''' </summary>
    Private Shared _traceManager As New TraceManager(GetType(MenuItems).Namespace)
    ''' <summary>
    ''' Captured when the class's shared fields are initialised; ShowCriticalErrorMessageBox
    ''' compares against this thread and marshals to its dispatcher when an error arrives on another
    ''' thread.
    ''' </summary>
    Private Shared ReadOnly _mainThread As Thread = Thread.CurrentThread
    ''' <summary>
    ''' Besides collecting first-chance exceptions through LogException, it is added as a trace
    ''' listener by Activate when event logging is on, so it also receives trace output.
    ''' </summary>
    Private Shared _ExceptionHistoryViewModel As New EventsViewModel

#End Region

#Region "Event Registration Methods"
    ''' <summary>
    ''' Called only from ActivateLicensed once IsActivated is set, so sheet, workbook, calculation,
    ''' pivot and window events reach the handlers only after menus and functions exist;
    ''' WindowDeactivate is routed to the WorkbookDeactivate handler. WorkbookOpen and
    ''' WorkbookActivate are attached earlier, in AutoOpen.
    ''' </summary>
    Private Shared Sub AddExcelHandlers(application As IApplication)

      AddHandler application.SheetActivate, AddressOf ExcelHandlers.SheetActivate
      AddHandler application.SheetBeforeDoubleClick, AddressOf ExcelHandlers.SheetBeforeDoubleClick
      AddHandler application.SheetBeforeRightClick, AddressOf ExcelHandlers.SheetBeforeRightClick
      AddHandler application.SheetChange, AddressOf ExcelHandlers.SheetChange
      AddHandler application.SheetDeactivate, AddressOf ExcelHandlers.SheetDeactivate
      AddHandler application.SheetSelectionChange, AddressOf ExcelHandlers.SheetSelectionChange
      AddHandler application.WorkbookBeforeClose, AddressOf ExcelHandlers.WorkbookBeforeClose
      AddHandler application.WorkbookBeforeSave, AddressOf ExcelHandlers.WorkbookBeforeSave
      AddHandler application.AfterCalculate, AddressOf ExcelHandlers.AfterCalculate
      AddHandler application.SheetPivotTableUpdate, AddressOf ExcelHandlers.SheetPivotTableUpdate
      AddHandler application.WindowActivate, AddressOf ExcelHandlers.WindowActivate
      AddHandler application.WindowDeactivate, AddressOf ExcelHandlers.WorkbookDeactivate

    End Sub
#End Region

#Region "Activation Methods"
    ''' <summary>
    ''' Turns file tracing on or off. Enabling builds the listener only once: it prunes old *log
    ''' files in an existing Logs folder under roaming application data, or creates that folder,
    ''' then adds the listener and writes the context plus, when activated, each connection. If a
    ''' step throws once the listener exists, the listener is removed and the error rethrown;
    ''' Activate reacts by switching the logging setting off.
    ''' </summary>
    Public Shared Sub EnableLogging(enable As Boolean)
      If enable Then
        Try
          If _fileLogTraceListener Is Nothing Then
            Dim formattedDateString As String = Regex.Replace(DateTime.Now.ToString("s"), "\W", "")
            Dim logFileName As String = String.Concat(formattedDateString, ".log")
            Dim logfilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppSettingshelpers.ProductName, "Logs")

            If Directory.Exists(logfilePath) Then
              ' Pruning runs only when the folder already exists and the setting is zero or more
              ' days; a negative setting keeps every file, and a newly created folder has nothing
              ' to prune.
              If AppSettingshelpers.DeleteLogsAfterDays >= 0 Then
                FileHelpers.DeleteOldFiles(logfilePath, "*log", AppSettingshelpers.DeleteLogsAfterDays)
              End If
            Else
              Directory.CreateDirectory(logfilePath)
            End If

            ' Daily files named after the product, each capped at 10,000,000 bytes.
            _fileLogTraceListener = New FileLogTraceListener With {.BaseFileName = AppSettingshelpers.ProductName, .Location = LogFileLocation.Custom, .CustomLocation = logfilePath, .LogFileCreationSchedule = LogFileCreationScheduleOption.Daily, .MaxFileSize = 10000000}
          End If

          Trace.Listeners.Add(_fileLogTraceListener)
          ' The sortable "s" format, so log start times sort correctly as text.
          Trace.WriteLine($"Trace to log file started at {DateTime.Now.ToString("s")}")
          Trace.WriteLine(TraceHelper.GetContextInformationText())

          If IsActivated Then
            For Each connection In ConnectionManager.Connections
              Trace.WriteLine(TraceHelper.GetConnectionInfoText(connection))
            Next
          End If

          Trace.Flush()
        Catch ex As Exception When _fileLogTraceListener IsNot Nothing
          Trace.Listeners.Remove(_fileLogTraceListener)
          Throw
        End Try
      Else
        Trace.WriteLine($"Trace to log file disabled at {DateTime.Now.ToString("s")}")
        Trace.Flush()
        Trace.Listeners.Remove(_fileLogTraceListener)
      End If
      ' AutoFlush is on only while logging is enabled and no attached debugger is logging, so
      ' every trace line reaches the file without an explicit Flush.
      Trace.AutoFlush = enable AndAlso Not (Debugger.IsLogging)
    End Sub

    'Activate the addin
    Friend Shared Sub Activate()
      ' Filled by ActivateLicensed through ByRef and read in Finally to pause 100 ms before the
      ' splash closes; it stays False whenever activation fails before ActivateLicensed sets it.
      Dim preventExcelInteractionDuringShutdown As Boolean

      Dim application As IApplication = ExcelProviders.Application
      XDIFMsgBox.Title = AppSettingshelpers.ProductName
      If AppSettingshelpers.DeveloperMode Then XDIFMsgBox.Title += " - Developer Mode"

      ' A logging failure is not fatal: the setting is turned off, the reason traced and
      ' activation continues without a log file.
      If AppSettingshelpers.EnableLogging Then
        Try
          EnableLogging(enable:=True)
        Catch ex As Exception
          AppSettingshelpers.EnableLogging = False
          Trace.WriteLine($"Unable to start logging to file: {ex.Message}")
        End Try
      End If

      Try
        IsActivating = True

        ' From here on first-chance exceptions are recorded; the Catch below removes the handler
        ' again if activation fails.
        If AppSettingshelpers.LogEvents Then
          AddHandler AppDomain.CurrentDomain.FirstChanceException, AddressOf FirstChanceHandler
          Trace.Listeners.Add(ExceptionHistoryViewModel)
        End If

        ' Excel's window handle is stored before any dialog or splash is shown.
        ExcelWindow.Handle = New IntPtr(application.Hwnd)

        ' Missing or wrongly typed required files throw here, before any configuration is loaded,
        ' and surface as the activation-failed message.
        CheckRequiredFiles()

        ConfigurationManager.Load()

        SplashScreen.ShowSplash(False)
        SplashScreen.Progress = 45

        Dim startTime As Date = Now

        _traceManager.TraceInformation("Loading configuration files...")

        LoadManagers()

        ' Elapsed seconds with two decimals; for example 2.345 seconds is traced as 2.35.
        _traceManager.TraceInformation("Finished after " & DateTime.Now.Subtract(startTime).TotalSeconds.ToString("0.00") & " seconds")

        ' The licence check runs after the managers are loaded but before anything is built; a
        ' throw here skips ActivateLicensed, so IsActivated stays False.
        LicenseManager.StartupCheck(DateTime.Now, Globals.ApplicationInformation.Version)

        ' Uses the user limit of the first licence entry only; an empty licence list makes the
        ' index throw and activation fails.
        ConnectionManager.CheckUserCounts(ConfigurationManager.Instance.LicenseInfos(0).MaxUserCount)

        ActivateLicensed(application, preventExcelInteractionDuringShutdown)

      Catch ex As Exception
        ' IsActivated shows where the failure arose: False means activation itself failed, so the
        ' first-chance handler is removed and the activation-failed message shown; True means
        ' ActivateLicensed had already set it and a later step threw, so only the error is shown.
        If Not IsActivated Then
          RemoveHandler AppDomain.CurrentDomain.FirstChanceException, AddressOf FirstChanceHandler
        End If

        If IsActivated Then
          XDIFMsgBox.ShowEx(ex)
        Else
          ' An unreachable licence service surfaces as EndpointNotFoundException and is wrapped so
          ' the message points the user at the service.
          If TypeOf ex Is EndpointNotFoundException Then
            Dim myEx As New InsightException("An Error of type " & ex.GetType.FullName & " was encountered while attempting to communicate with the license service. Please check that the license service is running.")
            XDIFMsgBox.ShowMsg(AppSettingshelpers.ProductName & " " & ResourceHelper.GetString("Messages\Activation", "Activation_Failed"), myEx)
          Else
            XDIFMsgBox.ShowMsg(AppSettingshelpers.ProductName & " " & ResourceHelper.GetString("Messages\Activation", "Activation_Failed"), ex)
          End If
        End If

      Finally

        ' Set by ActivateLicensed only when the Visualisation feature is visible and the reported
        ' Excel version number is above 11.
        If preventExcelInteractionDuringShutdown Then
          Thread.Sleep(100)
        End If
        SplashScreen.CloseSplash()

        IsActivating = False
      End Try

      ' Runs outside the Try, so failures in the after-activation steps escape Activate instead of
      ' being shown as activation failures.
      If IsActivated Then
        AfterActivated(application)
      End If

    End Sub

    ''' <summary>
    ''' What activation sets up once the licence check has passed: connections tested, menus and
    ''' functions built, handlers attached, IsActivated set, the data engine started. Activate calls
    ''' it only after LicenseManager.StartupCheck.
    ''' </summary>
    Friend Shared Sub ActivateLicensed(application As IApplication, ByRef preventExcelInteractionDuringShutdown As Boolean)
        SplashScreen.Progress = 85

        ' The splash status text comes from localised resources.
        SplashScreen.Status = ResourceHelper.GetString("Messages\Activation", "Testing_Connections")
        _traceManager.TraceInformation("Testing connections...")

        ConnectionManager.ValidateConnectionsAndModels()

        For Each connection In ConnectionManager.Connections
          If connection.Parameters IsNot Nothing Then
            For Each parameter In connection.Parameters
              ' The first parameter that fails validation stops activation with a message naming
              ' the parameter and the connection number; connections whose Parameters is Nothing
              ' are skipped.
              If IParameterBase_ValidateConnectionParameter.ValidateConnectionParameter(parameter) = False Then
                Throw New InsightException(String.Format(ResourceHelper.GetString("Messages\Connections", "Connection_Parameter_Value_Missing"), parameter.DisplayName, connection.ConnectionNo))
              End If
            Next
          End If

          Trace.WriteLine(TraceHelper.GetConnectionInfoText(connection))
        Next

        RaiseEvent ConnectionsTested(New EventArgs)

        ' A new worker is created on each activation; its DoWork fetches models while menus and
        ' functions are built, and nothing here waits for it to finish.
        ensuresqlQueriesBackgroundWorker = New BackgroundWorker
        ensuresqlQueriesBackgroundWorker.RunWorkerAsync()

        SplashScreen.Progress = 100

        SplashScreen.Status = ResourceHelper.GetString("Messages\Activation", "Building_Objects")

        _traceManager.TraceInformation("Building Excel Menus...")
        buildMenus()
        _traceManager.TraceInformation("Building Functions...")
        ' Runs through Excel's Run so the registration happens in a macro context. BuildFunctions
        ' records an InsightException instead of throwing, so the check below turns a recorded
        ' failure into an activation error.
        application.Run("BuildFunctions")

        If _buildFunctionException IsNot Nothing Then
          Throw _buildFunctionException
        End If

        ' Triggers are added or updated for every workbook already open at activation.
        For Each workbook In application.Workbooks
          TriggerHelper.AddOrUpdateTriggers(workbook)
        Next

        ' Only read by Activate's Finally, to pause before the splash closes.
        preventExcelInteractionDuringShutdown = FeatureManager.IsFeatureVisible("Visualisation") AndAlso
                                                ExcelHelpers.GetExcelVersion(application) > 11

        SplashScreen.Progress = 100
        ' A fresh diagnostics instance replaces any earlier one at each activation.
        CacheDiagnostics.Instance = New CacheDiagnostics

        'set threading off for these operations
        SetMultiThreading.SetMultiThreading(ExcelProviders.Application)
        ' IsActivated turns True before the handlers, hooks and data engine are set up, so an
        ' error in those steps is treated by Activate as a post-activation error.
        IsActivated = True
        ' Refreshes the ribbon so its controls reflect the activated state; does nothing when no
        ' ribbon has been assigned.
        InvalidateRibbon()

        AddExcelHandlers(ExcelProviders.Application)

        'Workaround to be removed in 5.3
        If AppSettingshelpers.DisableFunctionLookup = False Then
          ' Both dialogue hooks are skipped when function lookup is disabled in the settings;
          ' Close removes them either way.
          DialogueHook.CreateCBTHook()
          DialogueHook.CreateCALLWNDPROCHook()
        End If

        'Initialise the data engine
        Dim dataEngine As New LocalDataEngine() With {
        .CachePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppSettingshelpers.ProductName, "Cache"),
        .MasterEncryptionKeyContainerName = $"{AppSettingshelpers.ProductName} Cache Master Key",
        .CancellationTimeout = TimeSpan.FromSeconds(30)
        }
        ' Called on each activation before the engine is published through Globals.
        dataEngine.ResetMasterEncryptionKey()
        Globals.DataEngine = dataEngine
        ' From here each finished data-engine calculation triggers DataEngine_CalculationComplete.
        AddHandler Globals.DataEngine.CalculationComplete, AddressOf DataEngine_CalculationComplete

        BackgroundUIAppContext.EnsureBackgroundTask()
        ' Raised last, once the data engine is available to listeners.
        RaiseEvent Activated(New EventArgs)
    End Sub

    ''' <summary>The steps Activate runs once activated, outside its error handling.</summary>
    Friend Shared Sub AfterActivated(application As IApplication)
      ' These run after the splash has closed and IsActivating is cleared; a throw from any of
      ' them escapes Activate.
      ListAndTableFunctions.CheckForProtectedSheets()
      CleanUpHelpers.FixDuplicateUniqueIds(application)
      EnsureLookupButtons.EnsureLookupButtonsX(application)
      ' The task is started but not awaited, so Activate returns before the refresh-on-open check
      ' runs.
      RefreshOnOpenAsync()
    End Sub

    ''' <summary>
    ''' Relocks cells once queries finish. The Static flag drops repeat calls while one run is
    ''' pending, and the queued macro's Finally clears it. The wait lasts until no query is
    ''' executing and, evaluated through the captured dispatcher,
    ''' RefreshHelpers.RelockCellsContainNA returns False; the relock is then queued as an Excel
    ''' macro with calculation set to manual, and the cursor, wait window and calculation mode are
    ''' restored afterwards.
    ''' </summary>
    Private Shared Sub RelockCellsPostRefresh()
      Static myLock As Boolean = False

      If myLock = False Then
        myLock = True
        PleaseWait.ShowAsync()

        ExcelProviders.Application.Cursor = xlMousePointer.xlWait
        ' Captured before the wait so its second condition is evaluated on the dispatcher of the
        ' thread that started the relock.
        Dim uiDispatcher As Dispatcher = Dispatcher.CurrentDispatcher
        ThreadUtil.WaitFor(Function() QueryExecuter.QueriesExecuting = False, Function() uiDispatcher.InvokeAndWait(Function() Not (RefreshHelpers.RelockCellsContainNA()))) _
      .ContinueWith(Sub()
                      ExcelAsyncUtil.QueueAsMacro(
                    Sub()
                      Dim excelState As New ExcelStateManager

                      Try
                        ' Manual calculation keeps Excel from recalculating while the cells are
                        ' relocked.
                        excelState.SetToManual()
                        RefreshHelpers.RelockCellsPostRefresh()
                      Catch ex As Exception
                        XDIFMsgBox.ShowEx(ex)
                      Finally
                        ' Cleared first in Finally so a later relock can start even when this one
                        ' threw.
                        myLock = False
                        ExcelProviders.Application.Cursor = xlMousePointer.xlDefault
                        PleaseWait.HideAsync()
                        excelState.RestoreFromManual()
                      End Try
                    End Sub)
                    End Sub
                               )
      End If

    End Sub

    ''' <summary>
    ''' Runs when the data engine finishes a calculation. The work is queued as a macro so it runs
    ''' in Excel's macro context: in manual calculation mode it recalculates with IsRefreshing
    ''' forced True and then put back to its previous value, and it starts a relock when one is
    ''' pending.
    ''' </summary>
    Private Shared Sub DataEngine_CalculationComplete(sender As Object, e As EventArgs)
      'Manually calculate dirty cells as per request 13490
      ExcelAsyncUtil.QueueAsMacro(
          Sub()

            If ExcelProviders.Application.Calculation = CalculationMode.Manual Then
              Dim isCalculating As Boolean = RefreshHelpers.IsRefreshing
              RefreshHelpers.IsRefreshing = True
              ExcelProviders.Application.Calculate()
              RefreshHelpers.IsRefreshing = isCalculating
            End If

            If RefreshHelpers.RequireRelockPostRefresh Then
              RelockCellsPostRefresh()
            End If
          End Sub)

      ' Called directly, so refresh tracking ends before the queued recalculation and relock have
      ' run.
      RefreshTracker.EndRefreshTracking()
    End Sub

    Private Shared Sub backgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ensuresqlQueriesBackgroundWorker.DoWork
      ' Runs on the worker's thread; an exception from EnsureDBModels is captured by
      ' BackgroundWorker into its completion arguments instead of reaching Excel.
      e.Result = EnsureDBModels()
    End Sub

    ''' <summary>
    ''' Returns True once every connection's model has been fetched; the first GetDBModel failure
    ''' ends the loop.
    ''' </summary>
    Private Shared Function EnsureDBModels() As Boolean
      For Each connection As Connection In ConnectionManager.Connections
        connection.GetDBModel()
      Next
      Return True
    End Function

    'Refresh the add-in on Developer mode change
    Friend Shared Sub OnDeveloperModeActivated()
      ' Rebuilds the worksheet functions only when Reset succeeded; queuing lets the macro run
      ' once Excel can accept macros.
      If Reset() Then
        ExcelAsyncUtil.QueueAsMacro(Sub() RunMacro.Invoke("BuildFunctions"))
      End If
    End Sub

    ''' <summary>
    ''' Waits, pumping messages every 100 ms, while the function wizard is open or a workbook
    ''' refresh is running, so the reset never runs under either. The file extension then picks the
    ''' rebuild: .function rebuilds functions, .visualisation resets visualisations, .xdfx does
    ''' both, and any other extension only resets. e must be a FileSystemEventArgs or the cast
    ''' throws.
    ''' </summary>
    Private Shared Sub ConfigurationManager_FileChanged(sender As Object, e As EventArgs)
      While ExcelProviders.ThreadSafeApplication.IsInFunctionWizard OrElse RefreshTracker.IsWorkbookRefreshing
        Thread.Sleep(100)
        System.Windows.Forms.Application.DoEvents()
      End While

      NeedsReset = True
      If Reset() Then
        Dim file As New FileInfo(DirectCast(e, FileSystemEventArgs).FullPath)
        Select Case file.Extension
          Case ".function"
            ExcelAsyncUtil.QueueAsMacro(Sub() RunMacro.Invoke("BuildFunctions"))
          Case ".visualisation"
            ExcelAsyncUtil.QueueAsMacro(Sub() RunMacro.Invoke("ResetVisualisations"))
          Case ".xdfx"
            ExcelAsyncUtil.QueueAsMacro(Sub() RunMacro.Invoke("BuildFunctions"))
            ExcelAsyncUtil.QueueAsMacro(Sub() RunMacro.Invoke("ResetVisualisations"))
        End Select
      End If

    End Sub

    ''' <summary>
    ''' Reloads the configuration and everything built on it, returning False on failure. A
    ''' configuration that cannot be reloaded is shown and clears NeedsReset. Otherwise the memory
    ''' cache and data engine are cleared, the loaded file paths re-cached under one key and the
    ''' managers reloaded; if that fails after activation NeedsRestart is set, while before
    ''' activation the exception propagates to the caller.
    ''' </summary>
    Friend Shared Function Reset() As Boolean
      Try
        ConfigurationManager.Reset()
      Catch ex As Exception
        XDIFMsgBox.ShowEx(ex)
        NeedsReset = False
        Return False
      End Try

      Try
        MemoryCache.Instance.Clear()
        Globals.DataEngine.Reset()

        Dim filePaths As IEnumerable(Of String) = ConfigurationManager.Instance.LoadedFilePathStrings
        ' One Object entry per file path keeps the two lists parallel; for example, three loaded
        ' files give three Object entries.
        Dim caches As IList(Of DataType) = filePaths.Select(Function(item) DataType.[Object]).ToList
        MemoryCache.Instance.AddItem("Configuration Files", filePaths, caches, ConfigurationManager.Instance.GetLoadedFilesMetadata, False)

        ResetManagers()
      Catch ex As Exception When IsActivated
        XDIFMsgBox.ShowEx(
          New InsightException(
            "A serious within " & AppSettingshelpers.ProductName & " error has occurred. Please save any open files and restart Microsoft Excel to continue.", ex))
        NeedsRestart = True
        Return False
      End Try

      Return True
    End Function

    ''' <summary>
    ''' Activate's step before the licence check that loads the managers from the configuration and
    ''' hands later changes of its files (watched in developer mode) to the add-in's reset.
    ''' </summary>
    Friend Shared Sub LoadManagers()
      ' Uses the same reload that Reset uses, so startup and later file changes build the managers
      ' identically.
      ResetManagers()
      AddHandler ConfigurationManager.FileChanged, AddressOf ConfigurationManager_FileChanged
    End Sub

    Friend Shared Sub ResetManagers()
      ' Managers load in this order, with categories last; BuildFunctions later walks the function
      ' categories loaded here.
      ConnectionManager.LoadFromConfigurationManager()
      FeatureManager.LoadFromConfigurationManager()
      FunctionManager.LoadFromConfigurationManager()
      ListManager.LoadFromConfigurationManager()
      TableManager.LoadFromConfigurationManager()
      VisualisationManager.LoadFromConfigurationManager()
      CategoryManager.LoadFromConfigurationManager(AppSettingshelpers.ProductName)
    End Sub

    ''' <summary>
    ''' Checked in order: the provider file exists, the configuration file exists, and the
    ''' configuration file ends in .con in any letter case; the first failure throws with a
    ''' localised message.
    ''' </summary>
    Private Shared Sub CheckRequiredFiles()
      'Throw exceptions on missing files
      If Not FileHelpers.FileExists(RegistryManager.ProviderFile) Then
        Throw New InsightException(ResourceHelper.GetString("Configuration", "No_Provider_File"))
      ElseIf Not FileHelpers.FileExists(RegistryManager.ConfigurationFile) Then
        Throw New InsightException(ResourceHelper.GetString("Configuration", "No_Config_File"))
      ElseIf Not Path.GetExtension(RegistryManager.ConfigurationFile).Equals(".con", StringComparison.OrdinalIgnoreCase) Then
        Throw New InsightException(String.Format(ResourceHelper.GetString("Configuration", "Invalid_Config_File"), RegistryManager.ConfigurationFile))
      End If
    End Sub

    Private Shared Sub OpenConnectionPools()
      'If connections are not found throw an insightException
      If ConnectionManager.Connections.Count = 0 Then
        Throw New InsightException(ResourceHelper.GetString("Messages\Connections", "No_Connections"))
      End If

      ConnectionManager.OpenConnectionPools()

    End Sub

    'activate excel menus
    Private Shared Sub buildMenus()
      Thread.Sleep(100)
      ExcelProviders.Application.Run("Build2003AfterActivateMenu")
    End Sub
#End Region

#Region "Build Functions"
    'builds functions from configuration
    Public Shared Sub BuildFunctions()
      ' Cleared first so a failure from an earlier build is not rethrown by ActivateLicensed.
      _buildFunctionException = Nothing

      ' Registers each function category with Excel-DNA as one batch, keeping the three lists
      ' parallel with one entry per function. When a function throws an InsightException, it is
      ' recorded and the rest of that category is skipped. The functions collected so far in that
      ' category are still registered, and later categories still run. A later failure overwrites
      ' the recorded one; other exception types propagate out of the method.
      For Each Category As Configuration.Category In CategoryManager.GetFunctionCategories
        Dim delegates As New List(Of [Delegate])
        Dim methodAttributes As New List(Of Object)
        Dim argumentAttributes As New List(Of List(Of Object))

        For Each func As Configuration.[Function] In Category.Functions
          _traceManager.TraceInformation("Registering: " & func.Name)

          Try
            Dim info = ExcelRegistrationInfo.FromFunction(func)
            delegates.Add(info.MethodDelegate)
            methodAttributes.Add(info.MethodAttribute)
            argumentAttributes.Add(info.ArgumentAttributes)
          Catch InsightEx As InsightException
            _buildFunctionException = New InsightException(String.Format("Error registering the function '{0}'", func.Name), InsightEx)
            Exit For
          End Try
        Next

        ' Called even when a category collected nothing, for example when its first function
        ' failed, in which case the lists are empty.
        ExcelIntegration.RegisterDelegates(delegates, methodAttributes, argumentAttributes)
      Next
    End Sub
#End Region

#Region "Menu Methods"
    Private Shared Sub InvalidateRibbon()
      If Not InsightRibbon Is Nothing Then
        InsightRibbon.Invalidate()
      End If
    End Sub

#End Region

#Region "Refresh Methodd"
    ''' <summary>
    ''' Returns True when the workbook is marked for refresh on open, after handing the active
    ''' workbook to MenuItems.RefreshWorkbookOnConfirmation; returns False otherwise.
    ''' </summary>
    Friend Shared Function RefreshWorkbookIfRequired() As Boolean

      If NameManager.GetRefreshOnOpen() Then
        MenuItems.RefreshWorkbookOnConfirmation(ExcelProviders.Application.ActiveWorkbook, False)
        Return True
      Else
        Return False
      End If
    End Function

    ''' <summary>
    ''' Waits one second, by which time Activate has returned. Only an InsightException is shown;
    ''' any other exception ends up in the returned task, which AfterActivated does not await.
    ''' </summary>
    Private Shared Async Function RefreshOnOpenAsync() As Task
      Await Task.Delay(1000)

      Try
        RefreshWorkbookIfRequired()
      Catch ex As InsightException
        XDIFMsgBox.ShowEx(ex)
      End Try
    End Function
#End Region

#Region "Visualisation"
    ''' <summary>
    ''' Looks the COM add-in up by its ProgID on first use; a failed lookup returns Nothing and is
    ''' tried again on the next read.
    ''' </summary>
    Friend Shared ReadOnly Property VisualisationAddin As ICOMAddin
      Get
        If _visualisationAddIn Is Nothing Then
          Try
            _visualisationAddIn = ExcelProviders.Application.COMAddins.Item("Insight.Visualisation")
          Catch
            _visualisationAddIn = Nothing
          End Try
        End If

        Return _visualisationAddIn
      End Get
    End Property
#End Region

#Region " Async Refresh Method "

    ''' <summary>
    ''' A hidden, macro-type worksheet function, so it may change application state such as
    ''' Interactive. It drains ExcelHandlers.ObjectIdQueue; the semaphore is released only when the
    ''' queue was non-empty, in Finally even if processing throws, and Interactive is restored there
    ''' too. It always returns Nothing.
    ''' </summary>
    <ExcelFunction(IsHidden:=True, IsMacroType:=True)>
    Public Shared Function XDIFAsyncRefresh() As Object
      If ExcelHandlers.ObjectIdQueue.Count > 0 Then
        Try
          'Prevent user interaction.
          ExcelProviders.Application.Interactive = False

          ProcessObjects(ExcelHandlers.ObjectIdQueue)

          ' The one-argument ProcessObjects catches every Exception, so the queue is cleared even
          ' when a refresh fails.
          ExcelHandlers.ObjectIdQueue.Clear()

        Finally
          ExcelHandlers.semaphore.Release()
          'Allow user interaction.
          ExcelProviders.Application.Interactive = True
        End Try
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Starts a refresh with an empty exclusion list and shows any failure after hiding the wait
    ''' window; for an AggregateException the first inner exception of the flattened aggregate is
    ''' shown.
    ''' </summary>
    Friend Shared Sub ProcessObjects(objectIds As IEnumerable(Of String))
      Try
        ProcessObjects(objectIds, New List(Of String))
      Catch ex As AggregateException
        PleaseWait.Hide(True)
        XDIFMsgBox.ShowEx(ex.Flatten.InnerException)
      Catch ex As Exception
        PleaseWait.Hide(True)
        XDIFMsgBox.ShowEx(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Refreshes each object ID and, recursively, the objects whose triggers reference the range it
    ''' refreshed. excludeList is shared down the recursion and gains each ID whose refresh returned
    ''' a range; those IDs are removed from the dependant lists handed to deeper calls. This ends
    ''' cycles: if A triggers B and B triggers A, the call for B gets an empty list. Each level
    ''' restores the sheet, the lookup button and Excel state in Finally.
    ''' </summary>
    Friend Shared Sub ProcessObjects(objectIds As IEnumerable(Of String), excludeList As IList(Of String))

      Using mysm As New ExcelStateManager

        'Store the current sheet and cell name.
        Using activeSheet As IWorksheet = ExcelProviders.Application.ActiveSheet.Clone,
          activeCell As IRange = ExcelProviders.Application.ActiveCell.Clone
          Dim hiddenLookupButtonRemoved As Boolean = False
          Dim unsuppressionRequired As Boolean
          Try
            mysm.SetToManual()

            hiddenLookupButtonRemoved = IRange_lookupButtons.RemoveLookupButton(activeSheet)

            unsuppressionRequired = False
            ' Unsuppression happens only when zero suppression exists, it applies on triggers, and
            ' at least one ID ends in !REP7CR; IDs with that suffix are otherwise skipped by the
            ' loop below.
            If (NameManager.GetZeroSuppresion(ExcelProviders.Application) IsNot Nothing AndAlso
                        NameManager.GetZeroSuppressionOnTriggers(ExcelProviders.Application)) _
            AndAlso objectIds.Where(Function(item) item.EndsWith("!REP7CR")).Count > 0 Then
              unsuppressionRequired = True
              PleaseWait.ShowAsync()
              SuppressionHelpers.Unsuppress(ExcelProviders.Application)
            End If

            For Each Id As String In objectIds
              If Not Id.EndsWith("!REP7CR") Then

                ' The wait window is shown for objects other than lists only when more than one ID
                ' is being processed.
                If NameManager.GetObjectType(Id, ExcelProviders.Application) <> XDIFObjectType.xlList _
                AndAlso objectIds.Count > 1 Then
                  PleaseWait.ShowAsync()
                End If

                Dim refreshedRange As IRange = RefreshHelpers.UpdateObject(Id, ExcelProviders.Application)
                If refreshedRange IsNot Nothing Then
                  Using r = refreshedRange.Clone
                    Dim objects As IList(Of String) = TriggerHelper.GetObjectIdsReferencingRange(r.Worksheet.Parent, r)
                    ' Added before recursing so the dependants of this object cannot lead back to
                    ' it.
                    excludeList.Add(Id)
                    ProcessObjects(RemoveProcessedObjects(objects, excludeList), excludeList)
                  End Using
                End If

              End If
            Next


            ' The active sheet is recalculated before suppression is reapplied.
            If unsuppressionRequired Then
              activeSheet.Calculate()
              AsyncSuppressionHelpers.ReApplySuppression()
            End If

          Finally
            ' Runs even after a failure, so the user ends on the sheet they started from.
            activeSheet.Select(True)

            If hiddenLookupButtonRemoved Then
              IRange_lookupButtons.EnsureLookupButton(activeCell)
            End If

            mysm.RestoreState()
            PleaseWait.HideAsync()
          End Try
        End Using
      End Using

    End Sub

    ''' <summary>
    ''' Removes every excluded ID from objectList in place and returns that same list; for example
    ''' {A,B,C} with exclusions {B} becomes {A,C}.
    ''' </summary>
    Private Shared Function RemoveProcessedObjects(objectList As IList(Of String), excludeList As IList(Of String)) As IList(Of String)
      For Each objectName In excludeList
        If objectList.Contains(objectName) Then
          objectList.Remove(objectName)
        End If
      Next

      Return objectList
    End Function
#End Region

#Region "Move Ranges"
    ''' <summary>
    ''' Collects the regions lying to the right of the active cell's region, plus an extra block
    ''' when the cell sits in a destination range, then cuts each of them five columns further
    ''' right. The active cell's own region is not collected.
    ''' </summary>
    Public Shared Sub MoveRanges()

      Dim sTarget As IRange = ExcelProviders.Application.ActiveCell
      Dim resultRanges As New rangeDictionary

      GetRanges(sTarget, xlDirection.xlToRight, resultRanges)
      Move(resultRanges, xlDirection.xlToRight)

    End Sub

    Private Shared Sub Move(list As rangeDictionary, direction As xlDirection)

      ' Highest index first, so regions further along move out of the way before nearer ones; for
      ' example, regions starting in columns 3 and 10 move the one at 10 first, then the one at 3.
      Dim query = From item In list
                  Order By item.Value.index Descending

      For Each item In query
        Dim r As IRange = item.Value.range
        Select Case direction
          Case xlDirection.xlToRight
            ' Five columns right for xlToRight, five rows down for xlDown.
            r.Cut(r.Offset(0, 5))
          Case xlDirection.xlDown
            r.Cut(r.Offset(5, 0))
          Case Else
            Throw New ArgumentException("Bad direction!")
        End Select
      Next

    End Sub

    Private Shared Sub GetRanges(target As IRange, direction As xlDirection, resultRanges As rangeDictionary)
      GetRanges(target, direction, resultRanges, 0)
    End Sub

    ''' <summary>
    ''' Walks regions depth-first. From the last column (last row for xlDown) of the target's
    ''' region, each cell's End in the direction gives a cell, and when that cell lies in the used
    ''' range its region is explored one level deeper. Regions found below the top level are
    ''' recorded by address with their sort index; the top-level region is not recorded.
    ''' </summary>
    Private Shared Sub GetRanges(target As IRange, direction As xlDirection, resultRanges As rangeDictionary, depth As Integer)
      Dim currentRegion = target.CurrentRegionX(XDIFObjectType.List, 0, 0, False)

      If Not resultRanges.ContainsKey(currentRegion.Address) Then
        Dim bottomRange As IRange

        If direction = xlDirection.xlDown Then
          bottomRange = currentRegion.Rows(currentRegion.RowCount)
        Else
          bottomRange = currentRegion.Columns(currentRegion.ColumnCount)
        End If

        For index As Integer = 1 To bottomRange.Cells.Count
          Dim targetCell As IRange = bottomRange.Cells.Item(index).[End](direction)

          If ExcelProviders.Application.Intersect(targetCell, targetCell.Worksheet.UsedRange) IsNot Nothing Then
            GetRanges(targetCell, direction, resultRanges, depth + 1)
          End If
        Next

        'Stopping infinite loop on CTRLDOWN
        If depth > 0 Then
          If Not resultRanges.ContainsKey(currentRegion.Address) Then
            Dim regionIndex = GetRegionIndex(currentRegion, direction)
            resultRanges.Add(currentRegion.Address, New IndexedRange(regionIndex, currentRegion))
          End If
        End If
      End If

      ' Only at the top level, and only when the starting cell is in a destination range whose
      ' address differs from its region: a block is added that is built from the destination's
      ' first row and the column after its last column, together with the region's last row and
      ' last column.
      If depth = 0 AndAlso DestinationRangeHelpers.IsInDestinationRange(target) Then
        Dim destinationRange As IRange = DestinationRangeHelpers.GetDestinationRangeName(target).RefersToRange

        If destinationRange.Address() <> currentRegion.Address() Then
          Dim addedDestinationRegion As IRange = destinationRange.Worksheet.Range(destinationRange.RowFirst, currentRegion.RowLast, destinationRange.ColumnLast + 1, currentRegion.ColumnLast)
          Dim addedDestinationIndex = GetRegionIndex(addedDestinationRegion, direction)
          resultRanges.Add(addedDestinationRegion.Address, New IndexedRange(addedDestinationIndex, addedDestinationRegion))
        End If
      End If

    End Sub

    ''' <summary>
    ''' Sort key for Move: the region's first column for xlToRight and its first row for xlDown; any
    ''' other direction throws.
    ''' </summary>
    Private Shared Function GetRegionIndex(currentRegion As IRange, direction As xlDirection) As Integer
      Dim regionIndex As Integer
      Select Case direction
        Case xlDirection.xlToRight
          regionIndex = currentRegion.Column
        Case xlDirection.xlDown
          regionIndex = currentRegion.Row
        Case Else
          Throw New ArgumentException("Bad direction!")
      End Select
      Return regionIndex
    End Function

    ''' <summary>
    ''' Pairs a region with the sort key that Move orders by.
    ''' </summary>
    Private Structure IndexedRange
      Sub New(index As Integer, range As IRange)
        Me.index = index
        Me.range = range
      End Sub

      Public index As Integer
      Public range As IRange
    End Structure

    ''' <summary>
    ''' Keyed by region address, so ContainsKey tells GetRanges whether a region is already
    ''' recorded.
    ''' </summary>
    Private Class rangeDictionary
      Inherits Dictionary(Of String, IndexedRange)
    End Class

#End Region

#Region "Properties"
    Friend Shared Property InsightRibbon() As IRibbonUI
      Get
        Return _InsightRibbon
      End Get
      Set(ByVal value As IRibbonUI)
        _InsightRibbon = value
      End Set
    End Property

    Friend Shared Property IsActivated As Boolean
      Get
        Return _IsActivated
      End Get
      Set(value As Boolean)
        _IsActivated = value
      End Set
    End Property

    Friend Shared ReadOnly Property ExceptionHistoryViewModel As EventsViewModel
      Get
        Return _ExceptionHistoryViewModel
      End Get
    End Property
#End Region

#Region "Shutdown Method"
    ''' <summary>
    ''' Raised by Close after the hooks are removed and the data engine is cancelled.
    ''' </summary>
    Public Shared Event Closed(e As EventArgs)

    ''' <summary>
    ''' Registered in AutoOpen for the whole AppDomain.
    ''' </summary>
    Private Shared Sub UnhandledException(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
      ShowCriticalErrorMessageBox(CType(args.ExceptionObject, Exception))
    End Sub

    Private Shared Sub UIThreadException(ByVal sender As Object, ByVal args As Threading.ThreadExceptionEventArgs)
      ShowCriticalErrorMessageBox(args.Exception)
    End Sub

    ''' <summary>
    ''' Traces the message under the Error category, then shows the critical error box on the main
    ''' thread, invoking through that thread's dispatcher when the error arrives on another thread.
    ''' </summary>
    Private Shared Sub ShowCriticalErrorMessageBox(ex As Exception)
      Trace.WriteLine(ex.Message, "Error")
      If Thread.CurrentThread.ManagedThreadId = _mainThread.ManagedThreadId Then
        CriticalErrorMessageBox.ShowEx(ex)
      Else
        Dispatcher.FromThread(_mainThread).InvokeAndWait(Sub() CriticalErrorMessageBox.ShowEx(ex))
      End If
    End Sub

    Private Shared Sub LogException(ex As Exception)
      ExceptionHistoryViewModel.AddEvent(New SmartViewEvent(ex))
    End Sub

    ''' <summary>
    ''' Attached by Activate when event logging is on; records each first-chance exception whose
    ''' Source is set and is not mscorlib in any letter case, so core-library exceptions are left
    ''' out of the history.
    ''' </summary>
    Public Shared Sub FirstChanceHandler(source As Object, e As FirstChanceExceptionEventArgs)
      If e.Exception.Source IsNot Nothing AndAlso Not (e.Exception.Source.Equals("mscorlib", StringComparison.OrdinalIgnoreCase)) Then
        LogException(e.Exception)
      End If
    End Sub

    Private Shared Sub OnClosed()
      RaiseEvent Closed(New EventArgs)
    End Sub

    ''' <summary>
    ''' Removes the dialogue hooks, forces a garbage collection, cancels the data engine only when
    ''' activation finished (the engine is created then), raises Closed and closes tracing; a stop
    ''' line is written first when a file log listener is attached.
    ''' </summary>
    Friend Shared Sub Close()
      'Remove any hooks

      DialogueHook.RemoveCBTHook()
      DialogueHook.RemoveCALLWNDPROCHook()

      GC.Collect()
      If IsActivated Then
        Globals.DataEngine.Cancel()
      End If
      OnClosed()

      Trace.WriteLine(AppSettingshelpers.ProductName & " closed!", "System")

      If Trace.Listeners.OfType(Of FileLogTraceListener).Any Then
        Trace.WriteLine($"Trace to log file stopped at {DateTime.Now.ToString("s")}")
      End If

      Trace.Close()

    End Sub
#End Region

    Private Shared Sub ForceRestart()
      ' Starts a new Excel from the current command line, split into the program path and its
      ' arguments as they were given, then quits this one.
      Dim program As String = Environment.GetCommandLineArgs()(0)
      Dim commandLine As String = Environment.CommandLine.TrimStart()
      ' GetCommandLineArgs gives the program path without quotes, so for a quoted path the two
      ' quote characters are skipped as well; for example, a command line that starts with the
      ' quoted path of a 9-character program skips 11 characters before the arguments.
      Process.Start(program, commandLine.Substring(If(commandLine.StartsWith(""""), program.Length + 2, program.Length)).TrimStart())

      ExcelProviders.Application.Quit()
    End Sub

    ''' <summary>
    ''' Runs when Excel loads the add-in, before Activate. It installs crash handlers, applies any
    ''' registry culture override, wraps Excel in the providers and records application information.
    ''' It then offers to re-enable the add-in when Excel has it disabled, restarting Excel if
    ''' accepted. It builds the menu shown before activation and hooks workbook open and activate.
    ''' Any Exception is shown rather than rethrown.
    ''' </summary>
    Public Sub AutoOpen() Implements IExcelAddIn.AutoOpen

      System.Windows.Forms.Application.EnableVisualStyles()

      Try
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf UIThreadException

        Dim myCulture As String = RegistryManager.OverrideCulture
        If Not String.IsNullOrWhiteSpace(myCulture) Then
          Dim customCulture As New CultureInfo(myCulture)
          Thread.CurrentThread.CurrentCulture = customCulture
          ' Default cultures make threads created later follow the override as well.
          CultureInfo.DefaultThreadCurrentCulture = customCulture
          CultureInfo.DefaultThreadCurrentUICulture = customCulture
        End If

        ' The UI culture follows the culture in every case, whether or not it was overridden.
        Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture

        ExcelProviders.Application = New ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application, isWrapping:=True)
        ExcelProviders.ThreadSafeApplication = New ExcelDnaProvider.Application

        Globals.ApplicationInformation = New ApplicationInfo(My.Application.Info.Version,
          My.Application.GetBitness,
          AssemblyInfo.ExpiryDays(My.Application.Info),
          AssemblyInfo.ProductDescSuffix(My.Application.Info),
          ExcelProviders.Application)

        Dim applicationVersion = ExcelHelpers.GetExcelVersion(ExcelProviders.Application)

        'Only register Smart View under the correct version of Excel.
        Dim excelVersion As ExcelVersion = ExcelVersionCollection.Instance.
          FirstOrDefault(Function(ev) ev.VersionNumber = Math.Floor(applicationVersion))

        ' Matched on the whole part of the Excel version; without a match the disabled-add-in
        ' check is skipped.
        If excelVersion IsNot Nothing Then
          Dim excelRegManager As New ExcelRegistryManager(excelVersion)
          Dim libraryName As String = DnaLibrary.CurrentLibrary.Name

          If excelRegManager.IsAddinDisabled(libraryName) AndAlso
          MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\Activation", "Enable_SmartView_Question"), AppSettingshelpers.ProductName),
                          AppSettingshelpers.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then

            excelRegManager.RemoveFromDisabledAddins(libraryName)

            MessageBox.Show(String.Format(ResourceHelper.GetString("Messages\Activation", "SmartView_Enabled"), AppSettingshelpers.ProductName),
                            AppSettingshelpers.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' Queued as a macro so the restart runs after AutoOpen has returned.
            ExcelAsyncUtil.QueueAsMacro(AddressOf ForceRestart)

          End If
        End If

        'See if the SpreadsheetGear type can be initialised.
        Dim spreadSheetGearException As InsightException = Nothing

        'Store the culture and reset it afterwards as the spreadsheet build may change it.
        Dim currentCulture As CultureInfo = Thread.CurrentThread.CurrentCulture

        ' A TypeInitializationException from the spreadsheet provider is held and thrown only
        ' after menus and handlers are set up, so the rest of startup still completes; the culture
        ' is restored in Finally either way.
        Try
          ExcelProviders.SpreadsheetGearApplication = New SpreadsheetGearProvider.Application
        Catch ex As TypeInitializationException
          spreadSheetGearException = New InsightException("Error Initialising Internal Component", ex)
        Finally
          Thread.CurrentThread.CurrentCulture = currentCulture
        End Try

        System.AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)

        ExcelWindow.Handle = New IntPtr(ExcelProviders.Application.Hwnd)

        ' Excel-DNA calls this when a worksheet function throws; its return value becomes the
        ' function's result.
        ExcelIntegration.RegisterUnhandledExceptionHandler(AddressOf DefaultErrorHandler)

        Menu.Build2003BeforeActivateMenu()

        AddHandler ExcelProviders.Application.WorkbookOpen, AddressOf ExcelHandlers.WorkbookOpen
        AddHandler ExcelProviders.Application.WorkbookActivate, AddressOf ExcelHandlers.WorkbookActivate

        If spreadSheetGearException IsNot Nothing Then
          Throw spreadSheetGearException
        End If

      Catch ex As Exception
        XDIFMsgBox.ShowEx(ex)
      End Try

    End Sub

    ''' <summary>
    ''' Left empty; teardown happens in Close.
    ''' </summary>
    Public Sub AutoClose() Implements IExcelAddIn.AutoClose
    End Sub

    ''' <summary>
    ''' Hands the exception object back unchanged as the failing function's result.
    ''' </summary>
    Public Function DefaultErrorHandler(exceptionObject As Object) As Object

      Return exceptionObject

    End Function

  End Class
End Namespace
