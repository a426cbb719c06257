' Excel-DNA ribbon for the NetSuite integration. When the ribbon loads it subscribes to host
' add-in events. On activation it refreshes the ribbon, loads budget custom segments in the
' background and starts license checks. After connections are tested, it resolves the first
' connection's data-centre URLs and makes sure a working token-based login token is stored,
' issuing and saving a new one when verification fails. Ribbon callbacks enable controls from the
' activation flag, the supported connections and whether custom segments have loaded. Action
' callbacks assemble the services and repositories that each upload or mapping form needs.
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Fenmetia.Insight
Imports Fenmetia.Insight.Configuration

<System.Runtime.InteropServices.ComVisible(True)>
Public NotInheritable Class NetSuiteRibbon
    Inherits ExcelDna.Integration.CustomUI.ExcelRibbon

    ''' <summary>
    ''' Provider ids are written in upper case, and SupportedConnections upper-cases each
    ''' connection's provider name before comparing, so matching ignores case.
    ''' </summary>
    Shared SupportedDataProviderIds As String() = {"B4E0B179-FF74-4460-AA57-9AB7D18B7537", "D9264989-6195-4BAD-81E6-75E5CE532ACC"}

    Public Shared Property RibbonUI As ExcelDna.Integration.CustomUI.IRibbonUI

    ''' <summary>
    ''' Shared so that the shared event handlers and the instance ribbon callbacks read the same
    ''' flag; it only ever goes from False to True.
    ''' </summary>
    Private Shared _isActivated As Boolean

    Private Shared _licenseChecker As Insight.LicenseChecker

    Private Shared ReadOnly Property SupportedConnections() As IEnumerable(Of Connection)
        Get
            Return ConnectionManager.Connections.Where(Function(connection) connection.DataProviderName.ToUpper.In(SupportedDataProviderIds)).Select(Function(connection) connection)
        End Get
    End Property

    Protected ReadOnly Property IsActivated As Boolean
        Get
            Return _isActivated
        End Get
    End Property


    ''' <summary>
    ''' Raised by the host add-in and subscribed in Ribbon_Loaded, so RibbonUI is already set when
    ''' this runs; invalidating first makes the ribbon re-query VisibleBeforeActivated and
    ''' EnabledAfterActivated.
    ''' </summary>
    Public Shared Sub InsightAddIn_Activated(e As System.EventArgs)

        _isActivated = True
        InvalidateRibbon()
        InitialiseCustomSegmentManager()

        ' Reads the first license entry without a bounds check; an offline license skips license
        ' checking completely.
        If (ConfigurationManager.Instance.LicenseInfos.Item(0).Type = LicenseType.Offline) Then
            Return
        End If

        For Each connection As Insight.Configuration.Connection In ConnectionManager.Connections

            If (String.IsNullOrWhiteSpace(connection.DataProvider.LicenseManagerAssembly)) Then
                Continue For
            End If

            ' The interval must be above zero and below Integer.MaxValue / 1000 (about 2147483),
            ' so the interval multiplied by 1000 still fits in an Integer.
            If ((Not String.IsNullOrWhiteSpace(connection.DataProvider.LicenseManagerAssembly)) AndAlso Configuration.AppSettingshelpers.LicenseTickInterval > 0 AndAlso _
                        Configuration.AppSettingshelpers.LicenseTickInterval < Integer.MaxValue / 1000) Then
                ' A checker is created for each qualifying connection and overwrites the field, so
                ' Terminate at close reaches only the last one started.
                _licenseChecker = New Insight.LicenseChecker()
                AddHandler Insight.LicenseChecker.LicenseCheckError, AddressOf LicenseChecker_LicenseCheckError
                _licenseChecker.Start(connection)
                ' The Closed cleanup is subscribed only here, so it runs only if at least one
                ' checker was started.
                AddHandler Insight.InsightAddIn.Closed, AddressOf InsightAddIn_Closed
            End If

        Next

    End Sub

    ''' <summary>
    ''' Called after connections are tested; it uses only the first connection, and it writes any
    ''' exception to the trace instead of letting it reach the add-in.
    ''' </summary>
    Private Shared Sub InitialiseNetSuiteUrls()
        Try
            Dim connection = ConnectionManager.Connections.FirstOrDefault

            If (connection Is Nothing) Then
                Exit Sub
            End If

            ' The account number comes from the parameter's default value with trailing whitespace
            ' trimmed.
            Dim netSuiteAccountNo = connection.Parameters("NetSuiteAccountNo").DefaultValue.TrimEnd

            Dim netSuiteService As New NetSuiteWebService
            Dim response As WebServices.GetDataCenterUrlsResult = netSuiteService.GetDataCenterUrls(netSuiteAccountNo)

            If Not response.status.isSuccess Then
                ' On a failed lookup only the first status detail is logged, and the stored URLs
                ' and token are left unchanged.
                Trace.WriteLine(response.status.statusDetail.First.message)
                Exit Sub
            End If

            Dim dataCenterUrls As WebServices.DataCenterUrls = response.dataCenterUrls

            ' These URLs are stored as user values, created if absent, before the token check, so
            ' the token calls below run with the resolved domains.
            connection.Parameters.GetOrAdd("NetSuiteUrl").UserValue.Value = dataCenterUrls.systemDomain
            connection.Parameters.GetOrAdd("NetSuiteWebServiceUrl").UserValue.Value = dataCenterUrls.webservicesDomain

            EnsureTBAConfigured(connection)

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the current consumer and token settings, verifies the token, and issues a new token
    ''' when verification fails. Only AggregateException is caught here; any other failure
    ''' propagates to the catch in InitialiseNetSuiteUrls.
    ''' </summary>
    Private Shared Sub EnsureTBAConfigured(connection As Insight.Configuration.Connection)
        Dim userSettingsService = CreateUserSettingsService()

        ApplyTBASettings(connection, userSettingsService)

        ' Test the token and clear it if not valid
        connection.Parameters.Remove("NetSuiteTokenError", True)
        ' The credentials are built after ApplyTBASettings, so they are created with the values it
        ' has just written.
        Dim credentialManager = New NetSuiteCredentialManager(connection)
        Dim netSuiteService As New NetSuiteWebService(credentialManager.WebServicesCredentials)

        Dim isTokenValid As Boolean = False

        ' Verification is attempted only when all four credential parts are non-blank; otherwise
        ' the token counts as invalid and a new one is requested.
        If ((Not String.IsNullOrWhiteSpace(credentialManager.WebServicesCredentials.ConsumerKey)) AndAlso
                    (Not String.IsNullOrWhiteSpace(credentialManager.WebServicesCredentials.ConsumerSecret)) AndAlso
                    (Not String.IsNullOrWhiteSpace(credentialManager.WebServicesCredentials.TokenId)) AndAlso
                    (Not String.IsNullOrWhiteSpace(credentialManager.WebServicesCredentials.TokenSecret))) Then
            Try
                Dim response = netSuiteService.GetTokenInfo
                ' A token is valid only if the reported company and role match the configured
                ' account number and role id and no error is returned.
                isTokenValid = ((response.CompanyId = credentialManager.WebServicesCredentials.AccountNumber) AndAlso
                    (response.RoleId = credentialManager.WebServicesCredentials.RoleId) AndAlso (response.Error Is Nothing))

                If (Not response.Error Is Nothing) Then
                    Trace.WriteLine(String.Format("Failed to verify access token: {0}", response.Error.Message))
                End If

            Catch ex As AggregateException
                Trace.WriteLine(String.Format("Failed to verify access token: {0}", ex.Flatten.InnerException.Message))
            End Try
        End If

        If (Not isTokenValid) Then
            Dim issueTokenResponse As IssueTokenResponse = Nothing

            Try
                ' A failed issue leaves issueTokenResponse as Nothing (exception) or carries an
                ' Error, which is also stored on the connection for display elsewhere.
                issueTokenResponse = netSuiteService.IssueToken()

                If (Not issueTokenResponse.Error Is Nothing) Then
                    Trace.WriteLine(String.Format("Failed to obtain new access token: {0}", issueTokenResponse.Error.Message))
                    connection.Parameters.GetOrAdd("NetSuiteTokenError").UserValue.Value = issueTokenResponse.Error.Message
                End If

            Catch ex As AggregateException
                Trace.WriteLine(String.Format("Failed to obtain new access token: {0}", ex.Flatten.InnerException.Message))
            End Try

            ' If issuing threw, the null-conditional stores Nothing, which replaces the saved
            ' token id and secret; both are saved Rijndael-encrypted.
            userSettingsService.AddConnectionSetting(connection.ConnectionNo, "NetSuiteTokenId", issueTokenResponse?.TokenId, EncryptionAlgorithm.Rijndael)
            userSettingsService.AddConnectionSetting(connection.ConnectionNo, "NetSuiteTokenSecret", issueTokenResponse?.TokenSecret, EncryptionAlgorithm.Rijndael)
            userSettingsService.Save()
            ' Reapplied so the connection parameters carry the token just saved rather than the
            ' rejected one.
            ApplyTBASettings(connection, userSettingsService)
        End If
    End Sub

    Private Shared Sub ApplyTBASettings(connection As Configuration.Connection, userSettingsService As Configuration.IUserSettingsService)
        ' Consumer key and secret are decrypted from app settings, while the token id and secret
        ' are read per connection number from the user settings file.
        connection.Parameters.GetOrAdd("NetSuiteConsumerKey").UserValue.Value = Configuration.Encryption.DecryptString(AppSettingsHelpers.NetSuiteConsumerKey)
        connection.Parameters.GetOrAdd("NetSuiteConsumerSecret").UserValue.Value = Configuration.Encryption.DecryptString(AppSettingsHelpers.NetSuiteConsumerSecret)
        connection.Parameters.GetOrAdd("NetSuiteTokenId").UserValue.Value = userSettingsService.GetConnectionSetting(connection.ConnectionNo, "NetSuiteTokenId")
        connection.Parameters.GetOrAdd("NetSuiteTokenSecret").UserValue.Value = userSettingsService.GetConnectionSetting(connection.ConnectionNo, "NetSuiteTokenSecret")
    End Sub

    Private Shared Function CreateUserSettingsService() As Configuration.IUserSettingsService
        ' The settings file path comes from the registry manager, and Load must run before any Get
        ' or Add call.
        Dim userSettingsService = New Fenmetia.Insight.Configuration.UserSettingsService(Configuration.RegistryManager.ConfigurationFile)
        userSettingsService.Load()
        Return userSettingsService
    End Function

    Private Shared Sub InitialiseCustomSegmentManager()
        Dim connection As Connection = Nothing
        Dim credentialManager As NetSuiteCredentialManager = Nothing

        Try
            ' Throws when there are no connections; the catch logs the error and skips segment
            ' loading.
            connection = ConnectionManager.Connections(0)
            credentialManager = New NetSuiteCredentialManager(connection)
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
            Exit Sub
        End Try

        ' Segment loading runs on a thread-pool task so activation does not wait for the web
        ' service call.
        Dim theTask = Task.Run(
            Sub()
                Try
                    Dim netSuiteService As New NetSuiteWebService(credentialManager.WebServicesCredentials, connection.CommandTimeout)
                    Dim customSegmentManager As New CustomSegmentManager(netSuiteService)
                    customSegmentManager.LoadBudgetCustomSegments()
                Finally
                    ' The Finally invalidates the BudgetUploadSettings control whether loading
                    ' succeeded or failed, so the ribbon re-reads that control's state.
                    NetSuiteRibbon.RibbonUI.InvalidateControl("BudgetUploadSettings")
                End Try
            End Sub)

        ' The exception is rethrown after Finally, so this continuation runs only on a fault and
        ' logs the innermost message.
        theTask.ContinueWith(Sub(t)
                                 Trace.WriteLine(String.Format("Error: Unable to load custom segments - {0}", t.Exception.Flatten.InnerException.Message))
                             End Sub, TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    Public Shared Sub InvalidateRibbon()
        ' Guards against calls made before Ribbon_Loaded has stored the ribbon handle.
        If (RibbonUI IsNot Nothing) Then
            RibbonUI.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Runs when the ribbon loads; all later event-driven work, such as activation and the
    ''' connection-test handlers, depends on these subscriptions.
    ''' </summary>
    Public Sub Ribbon_Loaded(ribbon As ExcelDna.Integration.CustomUI.IRibbonUI)
        RibbonUI = ribbon
        AddHandler Insight.InsightAddIn.Activated, AddressOf InsightAddIn_Activated
        AddHandler Insight.InsightAddIn.ConnectionsTested, AddressOf Insight_AddIn_ConnectionsTested
        AddHandler Configuration.Connection.ConnectionError, AddressOf Insight_ConnectionError
    End Sub

    Public Shared Sub Insight_AddIn_ConnectionsTested(e As System.EventArgs)
        InitialiseNetSuiteUrls()
    End Sub

    Public Overrides Function GetCustomUI(RibbonID As String) As String
        ' RibbonID is ignored, and the same resolved resource markup is returned for every ribbon.
        Return Insight.ExcelHelpers.GetResolvedCustomUI(My.Resources.CustomUI)
    End Function

    Public Function VisibleBeforeActivated(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Shown only until activation; after that, InvalidateRibbon makes the ribbon hide it.
        Return (Not _isActivated)
    End Function

    Public Function VisibleAfterActivated(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        Return Insight.Integration.CheckVisibility(control.Tag)
    End Function

    Public Function EnabledAfterActivated(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Requires activation and at least one connection whose provider is in
        ' SupportedDataProviderIds.
        Return (_isActivated AndAlso SupportedConnections.Any)
    End Function

    Public Function EnableMappingControl(control As ExcelDna.Integration.CustomUI.IRibbonControl) As Boolean
        ' Depends on the background load started in InitialiseCustomSegmentManager, whose Finally
        ' invalidation prompts the ribbon to ask again.
        Return CustomSegmentManager.Loaded
    End Function

    Public Sub BudgetUploadSettings_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try
            ' The readiness check runs before the COM wrapper is built, and every failure is shown
            ' in the add-in message box instead of escaping to Excel.
            SharedCallbacks.CheckExcelIsReady()
            Dim hostApplication = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, True)

            Dim settingsController As New BudgetUploadSettingsController(hostApplication)
            settingsController.ShowForm()

        Catch ex As Exception
            Insight.XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Public Sub BudgetUpload_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)
        Try
            SharedCallbacks.CheckExcelIsReady()
            Dim hostApplication = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, True)

            Dim uploadController As New BudgetUploadController(hostApplication)
            uploadController.ShowForm()

        Catch ex As Exception
            Insight.XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Public Sub Temp_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)

        ' Created outside the Try so the Finally can always restore the status bar and cursor.
        Dim hostApplication = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, True)

        Try
            If (hostApplication.ActiveWorkbook Is Nothing) Then
                Throw New InsightException(ResourceHelper.GetString("InsightStrings", "No_Workbook_Open"))
            End If

            hostApplication.StatusBar = "Loading Custom Segments..."
            Cursor.Current = Cursors.WaitCursor

            ' Uses the first connection, and builds a fresh custom segment repository each time,
            ' unlike TempJournalUploadUI_Action.
            Dim repositoryConnection = ConnectionManager.Connections(0)
            Dim credentialManager = New NetSuiteCredentialManager(repositoryConnection)
            Dim netSuiteService As New NetSuiteWebService(credentialManager.WebServicesCredentials, repositoryConnection.CommandTimeout)
            Dim customSegmentRespository As New CustomSegmentRepository(netSuiteService)
            Dim sheetMappingRepository As New ExcelSheetMappingRespository(hostApplication.ActiveWorkbook)
            Dim mappingTypeRepository = New MappingTypeRepository
            Dim mappingTypeService = New MappingTypeService(mappingTypeRepository, customSegmentRespository)
            Dim sheetMappingService = New SheetMappingService(sheetMappingRepository, mappingTypeService)
            ' The table service takes its snapshot of the active sheet now, so the form sees
            ' tables as they were when it opened.
            Dim tableService As ExcelTableService = New ExcelTableService(hostApplication.ActiveSheet)

            Dim sheetMappingController As New SheetMappingController(hostApplication, sheetMappingService, mappingTypeService, tableService)
            sheetMappingController.ShowForm()

        Catch ex As Exception
            Insight.XDIFMsgBox.ShowEx(ex)
        Finally
            Cursor.Current = Cursors.Default
            hostApplication.StatusBar = Nothing
        End Try

    End Sub

    Public Sub TempJournalUploadUI_Action(control As ExcelDna.Integration.CustomUI.IRibbonControl)

        Try

            Dim hostApplication = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, True)

            If (hostApplication.ActiveWorkbook Is Nothing) Then
                Throw New InsightException(ResourceHelper.GetString("InsightStrings", "No_Workbook_Open"))
            End If

            Dim repositoryConnection = ConnectionManager.Connections(0)
            Dim credentialManager = New NetSuiteCredentialManager(repositoryConnection)
            Dim netSuiteService As New NetSuiteWebService(credentialManager.WebServicesCredentials, repositoryConnection.CommandTimeout)
            Dim sheetMappingRepository As New ExcelSheetMappingRespository(hostApplication.ActiveWorkbook)
            Dim mappingTypeRepository = New MappingTypeRepository
            ' Reuses CustomSegmentRepository.Current when it is set, and otherwise builds a
            ' repository on the first connection's web service.
            Dim customSegmentRespository = If(CustomSegmentRepository.Current, New CustomSegmentRepository(netSuiteService))
            Dim mappingTypeService = New MappingTypeService(mappingTypeRepository, customSegmentRespository)
            Dim sheetMappingService = New SheetMappingService(sheetMappingRepository, mappingTypeService)

            Dim journalUploadController As New SheetMappingUploadController(hostApplication, sheetMappingService)
            journalUploadController.ShowForm()

        Catch ex As Exception
            Insight.XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    Private Shared Sub Insight_ConnectionError(ByVal sender As Object, ByVal e As Insight.Configuration.ExceptionEventArgs)
        Dim message As String = String.Format("SuiteAnalytics Connect is missing or the wrong version is installed. Please download and install the {0} SuiteAnalytics Connect ODBC Driver from NetSuite. {1}{2}",
                         Insight.Globals.ApplicationInformation.Bitness, Environment.NewLine, Environment.NewLine) + "More information about this error can be found in the Solution 7 Troubleshooting guide."

        ' The error is marked handled, then raised again as an InvalidOperationException that
        ' wraps the original exception and names the driver bitness.
        e.Handled = True

        Throw New InvalidOperationException(message, e.ErrorException)

    End Sub

    Private Shared Sub LicenseChecker_LicenseCheckError(e As LicenseErrorEventArgs)
        Insight.XDIFMsgBox.ShowEx(e.Exception)
    End Sub

    Private Shared Sub InsightAddIn_Closed(e As System.EventArgs)
        ' Stops the stored checker and removes every handler added by Ribbon_Loaded and
        ' InsightAddIn_Activated, including this one.
        _licenseChecker.Terminate(True)
        RemoveHandler Insight.LicenseChecker.LicenseCheckError, AddressOf LicenseChecker_LicenseCheckError
        RemoveHandler Insight.InsightAddIn.Activated, AddressOf InsightAddIn_Activated
        RemoveHandler Insight.InsightAddIn.ConnectionsTested, AddressOf Insight_AddIn_ConnectionsTested
        RemoveHandler Insight.InsightAddIn.Closed, AddressOf InsightAddIn_Closed
        RemoveHandler Configuration.Connection.ConnectionError, AddressOf Insight_ConnectionError
    End Sub

End Class
