Imports System.Windows.Forms

Public Class BudgetUploadController


    ''' <summary>
    ''' Excel application object
    ''' </summary>
    ''' <remarks></remarks>
    Private _application As Interfaces.Excel.IApplication

    Private _budgetImportNameManager As BudgetImportNameManager

    ''' <summary>
    ''' UI Form object
    ''' </summary>
    ''' <remarks></remarks>
    Private _budgetUploadView As IBudgetUploadView

    ''' <summary>
    ''' ViewModel
    ''' </summary>
    ''' <remarks></remarks>
    Private _budgetUploadViewModel As IBudgetUploadViewModel

    ''' <summary>
    ''' Progress reporting control
    ''' </summary>
    ''' <remarks></remarks>
    Private _progressForm As InsightForm(Of ProgressUserControl)
    Private _progressFormAllowClose As Boolean = False

    Private _progressViewModel As IProgressViewModel

    ''' <summary>
    ''' Input Form object
    ''' </summary>
    ''' <remarks></remarks>
    Private _uploadForm As InsightForm(Of BudgetUploadUserControl)

    Private _errorsOccured As Boolean = False

    Private cts As System.Threading.CancellationTokenSource

    ''' <summary>
    ''' Initailise instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(application As Interfaces.Excel.IApplication)

        _application = application

        _budgetImportNameManager = New BudgetImportNameManager(_application, _application.ActiveSheet)

        _NetSuiteConnection = Configuration.ConnectionManager.Connections(0)

        _WebServicesCredentials = GetWebServicesCredentials()

    End Sub

    ''' <summary>
    ''' Show Form
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowForm()
        _uploadForm = InsightFormFactory.GetSizeableInsightForm(Of BudgetUploadUserControl)(My.Resources.Messages.Budget_Upload)

        'Get a reference to the DataView user control
        _budgetUploadView = CType(_uploadForm.Controls(0), IBudgetUploadView)

        'Wireup event handlers
        With _budgetUploadView
            AddHandler .Upload, AddressOf UploadAsync
            AddHandler .Close, AddressOf Close
            LoadViewModel()
            'Load the Data view with viewmodel
            .InitialiseView(_budgetUploadViewModel)
        End With

        _uploadForm.ShowDialog()

    End Sub

    ''' <summary>
    ''' Create view model to load data view
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadViewModel()
        _budgetUploadViewModel = New BudgetUploadViewModel()


        'Load parameters from workbook
        _budgetImportNameManager.Load(_budgetUploadViewModel)

    End Sub

    ' <summary>
    ' Get NetSuiteConnection from configuration manager
    '  </summary>
    ' <value></value>
    ' <returns></returns>
    Private ReadOnly Property NetSuiteConnection As Configuration.Connection
        Get
            Return _NetSuiteConnection
        End Get
    End Property

    Private _NetSuiteConnection As Configuration.Connection

    ''' <summary>
    ''' Get NetSuiteUserCredentials from configuration manager
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Private ReadOnly Property WebServicesCredentials As NetSuiteWebServiceCredential
        Get
            Return _WebServicesCredentials
        End Get
    End Property

    Private _WebServicesCredentials As NetSuiteWebServiceCredential


    ''' <summary>
    ''' Create instance of NetSuiteCredentialManager to get Webservice Credentials
    ''' </summary>
    ''' <returns></returns>
    Private Function GetWebServicesCredentials() As NetSuiteWebServiceCredential

        Try
            Dim _credentialManager As NetSuiteCredentialManager = New NetSuiteCredentialManager(NetSuiteConnection)
            Return _credentialManager.WebServicesCredentials
        Catch ex As ArgumentNullException
            Throw New InvalidOperationException("Unable to validate NetSuite WebService connection.", ex)
        End Try

    End Function

#Region "User Interface Events"

    ''' <summary>
    ''' Close and dispose form and controls handling memory management etc.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Close(sender As Object, e As EventArgs)

        If Not _uploadForm.IsDisposed Then

            'Remove event handlers
            With _budgetUploadView
                RemoveHandler .Upload, AddressOf UploadAsync
                RemoveHandler .Close, AddressOf Close
            End With

            'Release the Input control
            _budgetUploadView = Nothing

            _uploadForm.Close()

        End If
    End Sub

#End Region

#Region "Progress Form"

    Private Function ShowUploadConfirmation(webservicesCredentials As NetSuiteWebServiceCredential) As DialogResult

        Dim nl = Environment.NewLine
        Dim nlnl = nl & nl

        Return MessageBox.Show("IMPORTANT: Please check and confirm the following settings." & nlnl & $"• NetSuite Account Id: {webservicesCredentials.AccountNumber}" & nl & $"• NetSuite Role Id: {webservicesCredentials.RoleId}" & nlnl & "If any settings are incorrect click CANCEL.", "Budget Upload Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation)

    End Function

    ''' <summary>
    ''' Create summary sheet
    ''' </summary>
    ''' <param name="startDateTime"></param>
    ''' <param name="webServicesCredentials"></param>
    ''' <param name="budgetUploadResults"></param>
    ''' <returns></returns>
    Private Function CreateSummarySheet(startDateTime As DateTime, webServicesCredentials As NetSuiteWebServiceCredential, budgetUploadResults As UploadResults) As Boolean
        Dim _bStatus As Boolean = True

        Dim summarySheet = UploadSummarySheet.NewBudgetPostingSummarySheet(Me._application, budgetUploadResults, webServicesCredentials, startDateTime)

        Try
            summarySheet.Create()
        Catch ex As Exception
            Trace.WriteLine("Failed to create Posting Budget(s) Summary Sheet: " & ex.Message, "Error")
            _bStatus = False
        End Try

        Return _bStatus

    End Function

#Region "Form Load, Form Close & Reset"

    ''' <summary>
    ''' Set UpBudget Upload view model and UI form on Cancel or Error
    ''' </summary>
    ''' <param name="message"></param>
    Private Sub HandleInterruptedUpload(message As String)

        _uploadForm.Cursor = Cursors.Default

        _budgetUploadViewModel.Uploading = False
        If _progressViewModel IsNot Nothing Then
            _progressViewModel.ProgressMessage = message
            _progressViewModel.Uploading = False
        End If
        CloseProgressForm()

        _uploadForm.Opacity = 100

    End Sub

    Private Sub ShowProgressForm(title As String, message As String)

        _progressForm = InsightFormFactory.GetFixedInsightForm(Of ProgressUserControl)(My.Resources.Messages.Budget_Upload)
        AddHandler _progressForm.FormClosing, AddressOf ProgressForm_FormClosing

        'Get a reference to the DataView user control
        Dim progressUserControl As IProgressView = CType(_progressForm.Controls(0), IProgressView)

        'Wireup event handlers
        AddHandler progressUserControl.Cancel, AddressOf ProgressForm_Cancel

        _progressViewModel = New ProgressViewModel
        With _progressViewModel
            .ProgressBarStyle = ProgressBarStyle.Marquee
            .ProgressMessage = message
            .Title = title
            .Uploading = True
        End With


        'Load the Data view with viewmodel
        progressUserControl.InitialiseView(_progressViewModel)

        _progressForm.Show(_uploadForm)

    End Sub

    Private Sub ProgressForm_FormClosing(sender As Object, e As FormClosingEventArgs)

        'Only allow the form to be closed if the upload has not started yet.
        If _progressFormAllowClose = False Then
            e.Cancel = True
            If _progressViewModel.Uploading Then
                'Request cancel budget upload
                If cts IsNot Nothing AndAlso Not cts.IsCancellationRequested Then CancelUpload()
            End If
        End If

    End Sub

    Private Sub ProgressForm_Cancel(sender As Object, e As EventArgs)
        CancelUpload()
    End Sub

    Private Sub CancelUpload()
        cts.Cancel()
        _progressViewModel.Uploading = False
        _progressViewModel.ProgressMessage = My.Resources.Messages.Cancelling
    End Sub

    Private Sub CloseProgressForm()
        _progressFormAllowClose = True
        CloseForm(_progressForm)
    End Sub

    ''' <summary>
    ''' Close the specified form's resources.
    ''' </summary>
    ''' <param name="form">Form required to be closed.</param>
    Private Sub CloseForm(form As Form)
        If form IsNot Nothing AndAlso Not form.IsDisposed Then
            form.Close()
            form = Nothing
            _progressFormAllowClose = False
        End If
    End Sub


#End Region

#End Region

#Region "Validation"


    ''' <summary>
    ''' Validate all external segments referenced in Boudget Uploads
    ''' </summary>
    Private Sub ValidateCustomSegments(budgetUploads As IEnumerable(Of BudgetUpload))

        'First get a list of unique custom segment names
        Dim ExternalSegmentNames As IEnumerable(Of String) = (From bu In budgetUploads From cs In bu.CustomSegments Select cs.Name).Distinct

        'Validate each custom segment name with a custom segment on the NetSuite Server
        For Each name As String In ExternalSegmentNames

            Dim Actual = CustomSegmentManager.CustomSegments.Any(Function(cs) cs.Name.Equals(name, StringComparison.OrdinalIgnoreCase))

            If Not Actual Then Throw (New InvalidOperationException($"Custom Segment '{name}' not found. Please check worksheet mappings."))

        Next

    End Sub

    ''' <summary>
    ''' Validate the viewmodel before attempting upload
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ValidateViewModel()

        'Get setup for validation
        Dim validationContext = New System.ComponentModel.DataAnnotations.ValidationContext(_budgetUploadViewModel, Nothing, Nothing)

        Dim validate As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)

        If Not System.ComponentModel.DataAnnotations.Validator.TryValidateObject(_budgetUploadViewModel, validationContext, validate, validateAllProperties:=True) Then

            Throw New Exception(validate(0).ErrorMessage)

        End If

    End Sub

#End Region

#Region "Implementation"

    ''' <summary> 
    ''' Update the UI based on the progress updates 
    ''' </summary> 
    ''' <param name="progressStatus">Progress Information</param> 
    Private Sub ReportProgress(progressStatus As ProgressReport)

        Dim t = progressStatus.Total
        Dim c = progressStatus.Value
        If Not String.IsNullOrEmpty(progressStatus.Title) Then _progressViewModel.Title = progressStatus.Title
        If Not String.IsNullOrEmpty(progressStatus.Message) Then _progressViewModel.ProgressMessage = progressStatus.Message
        If Not String.IsNullOrEmpty(progressStatus.Message2) Then _progressViewModel.ProgressMessage2 = progressStatus.Message2

        If progressStatus.Style = ProgressBarStyle.Blocks AndAlso
            c > 0 Then
            If c + 1 <= progressStatus.Total Then
                '' report upload in multiple steps
                _progressViewModel.Index = c + 1
            ElseIf c = progressStatus.Total Then
                ''Stay on same page + 1 (uploading visual feedback)
                _progressViewModel.Index = c
                _progressViewModel.Index = c - 1
            End If
        End If

        _progressViewModel.Index = c

        _progressViewModel.Total = t
        _progressViewModel.Uploading = progressStatus.Enabled
        _progressViewModel.ProgressBarStyle = progressStatus.Style

    End Sub

    ''' <summary>
    ''' Create BudgetUpload Objects and post to NetSuite as Budget Imports
    ''' </summary>
    ''' <param name="sender">Event sender</param>
    ''' <param name="e">Event arguments</param>
    ''' <remarks></remarks>
    Private Async Sub UploadAsync(sender As Object, e As EventArgs)

        Dim results As UploadResults = Nothing
        Dim startDate As Date = Date.Now

        Try
            'Clear the form closing flag.
            _progressFormAllowClose = False

            ValidateViewModel()

            _budgetImportNameManager.Save(_budgetUploadViewModel)

            Dim selectedSheets = _budgetUploadViewModel.Sheets.Where(Function(s) s.Selected).ToList

            'Hide the form to show the progress form
            _uploadForm.Opacity = 0

            'Check user is happy to proceed with settings before we do real uploads.
            If ShowUploadConfirmation(WebServicesCredentials) = DialogResult.OK Then

                cts = New System.Threading.CancellationTokenSource()

                'set the upload form to disabled and change cursor to hour glass
                _uploadForm.Cursor = Cursors.WaitCursor
                _budgetUploadViewModel.Uploading = True

                'This has the effect of making the default synchronization context a windows forms one, rather than invalid
                'See - professional .net framework page 492
                System.Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())

                'Read the excel values for each sheet
                '   This has to be done in the current thread because the user Interface owns this data.
                Dim budgetUploadSheetValues As New List(Of IBudgetUploadSheetValues)

                For Each budgetUploadSheet As BudgetUploadSheet In selectedSheets

                    Dim budgetUploadSheetValue As New BudgetUploadSheetValues(_application)

                    Try
                        budgetUploadSheetValue.Load(budgetUploadSheet.Name, _budgetUploadViewModel.ExcludeHiddenCells)

                    Catch ex As Exception
                        Throw New InvalidOperationException(String.Format(My.Resources.Messages.Budget_Upload_Settings_Not_Correct, budgetUploadSheet.Name), ex)
                    End Try

                    budgetUploadSheetValues.Add(budgetUploadSheetValue)

                Next

                'reset the upload form state
                _uploadForm.Cursor = Cursors.Default
                _uploadForm.Opacity = 0

                'Show progress form
                ShowProgressForm(My.Resources.Messages.Connecting_To_Netsuite, "")

                Dim progressReporter As New Progress(Of ProgressReport)(AddressOf ReportProgress)

                'Create Transaction Import objects form mapped budget upload sheets
                Dim testBudgetUploads = Await BuildBudgetUploadsAsync(progressReporter, budgetUploadSheetValues, cts.Token)

                If (testBudgetUploads IsNot Nothing AndAlso testBudgetUploads.Count > 0) Then

                    results = Await UploadBudgetUploadsAsync(progressReporter, testBudgetUploads, cts.Token)

                Else
                    results = New UploadResults

                End If

                _budgetUploadViewModel.Uploading = False
                CloseProgressForm()

            Else
                'Upload is canceled make form opacity 100 again
                _uploadForm.Opacity = 100
            End If

        Catch ex As OperationCanceledException
            HandleInterruptedUpload("Cancelled")
        Catch ex As Exception
            HandleInterruptedUpload("Error")
            XDIFMsgBox.ShowExAsync(New AggregateException(My.Resources.Messages.Budget_Upload_Failed, ex))
        Finally
            'Make sure the viewmodel is not in the uploading state.
            _budgetUploadViewModel.Uploading = False
            If _uploadForm IsNot Nothing Then _uploadForm.Cursor = Cursors.Default

        End Try

        Try
            If (results IsNot Nothing) Then
                _application.StatusBar = My.Resources.Messages.Generating_Summary_Sheet

                Dim ws As Interfaces.Excel.IWorksheet = _application.ActiveSheet

                If Not CreateSummarySheet(startDate, WebServicesCredentials, results) Then
                    ws.Activate()
                    MessageBox.Show("Posting Budget(s) Complete.", Configuration.AppSettingshelpers.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk)

                End If
            End If
        Catch ex As Exception
            XDIFMsgBox.ShowExAsync(ex)
        Finally
            _application.StatusBar = Nothing
            If (results IsNot Nothing) Then
                CloseForm(_uploadForm)
            End If


        End Try


    End Sub

    Private Async Function BuildBudgetUploadsAsync(progressIndicator As IProgress(Of ProgressReport), budgetUploadSheetValues As IList(Of IBudgetUploadSheetValues), ct As Threading.CancellationToken) As Task(Of IEnumerable(Of BudgetUpload))

        Dim BudgetUploads As New List(Of BudgetUpload)

        For Each budgetSheetData As IBudgetUploadSheetValues In budgetUploadSheetValues

            ct.ThrowIfCancellationRequested()
            Dim BudgetUploadBySheetResult = Await Factory.CreateBudgetUploadsAsync(budgetSheetData, ct)
            BudgetUploads.AddRange(BudgetUploadBySheetResult)

        Next

        ct.ThrowIfCancellationRequested()

        Return BudgetUploads

    End Function

    Private Function UploadBudgetUploadsAsync(progressIndicator As IProgress(Of ProgressReport), budgetUploads As IEnumerable(Of BudgetUpload), ct As Threading.CancellationToken) As Task(Of UploadResults)

        Return Task.Run(Function()

                            progressIndicator.Report(New ProgressReport With {.Title = My.Resources.Messages.Connecting_To_Netsuite, .Message = "", .Style = ProgressBarStyle.Marquee})

                            Dim netSuiteService As INetSuiteService = New NetSuiteWebService(WebServicesCredentials, NetSuiteConnection.CommandTimeout)


                            'initialise the SegmentRepository
                            Dim repository As New CustomSegmentManager(netSuiteService)
                            repository.LoadBudgetCustomSegments()

                            'try to validate before upload.
                            ValidateCustomSegments(budgetUploads)

                            'initialise
                            Dim budgetUploadManager As New BudgetUploadManager(netSuiteService, NetSuiteConnection.GetConnectionString(), Nothing)

                            'attach the progress events
                            UploadManagerHelper.SetProgressEvents(budgetUploadManager, progressIndicator, ct)

                            Return budgetUploadManager.Upload(budgetUploads)

                        End Function)

    End Function

#End Region

End Class
