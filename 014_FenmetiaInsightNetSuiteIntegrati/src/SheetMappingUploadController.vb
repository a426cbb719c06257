' Lets the user pick mapped worksheets in a modal dialog, converts their sheet mappings into
' journal headers and uploads them to NetSuite on a background task while a modeless progress
' window reports status. ShowForm is the entry point: it builds the sheet list from the stored
' mappings and wires the dialog's Upload and Close events to UploadAsync and Close. UploadAsync
' confirms the account and role, creates a fresh CancellationTokenSource, opens the progress
' window and awaits UploadToNetSuiteAsync, whose reports reach ReportProgress on the UI thread.
' The ProgressFormAllowClose flag lets the code close the progress window, while a user's own
' close attempt becomes a cancellation request.
Imports System.Threading
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Public Class SheetMappingUploadController

    Private _Application As IApplication 'IApplication
    Private _SheetMappingService As ISheetMappingService
    Private _NetSuiteWebService As INetSuiteService
    Private _NetSuiteWebServiceCredentials As NetSuiteWebServiceCredential
    Private _NetSuiteConnectionString As String
    ''' <summary>
    ''' Stays False except between CloseProgressForm's request and CloseForm's reset, so
    ''' ProgressForm_FormClosing treats any other close of the progress window as a cancel request.
    ''' </summary>
    Private _ProgressFormAllowClose As Boolean = False
    Private _ProgressViewModel As IProgressViewModel
    ''' <summary>
    ''' Replaced by UploadAsync before each upload; ProgressForm_FormClosing and CancelUpload cancel
    ''' through it.
    ''' </summary>
    Private _TokenSource As CancellationTokenSource
    Private _UploadViewModel As IBudgetUploadViewModel


    ''' <summary>
    ''' Always uses the first configured connection, so at least one must exist or the index throws;
    ''' the web service gets that connection's command timeout and its credentials, which are also
    ''' kept for the confirmation prompt and the summary sheet.
    ''' </summary>
    Public Sub New(application As IApplication, sheetMappingService As ISheetMappingService)
        _Application = application
        _SheetMappingService = sheetMappingService
        Dim connection As Connection = ConnectionManager.Connections(0)
        Dim _CredentialManager As New NetSuiteCredentialManager(connection)
        _NetSuiteConnectionString = connection.GetConnectionString()
        _NetSuiteWebServiceCredentials = _CredentialManager.WebServicesCredentials
        _NetSuiteWebService = New NetSuiteWebService(NetSuiteWebServiceCredentials, connection.CommandTimeout)
    End Sub

    Private ReadOnly Property Application As IApplication
        Get
            Return _Application
        End Get
    End Property

    Private ReadOnly Property SheetMappingService As ISheetMappingService
        Get
            Return _SheetMappingService
        End Get
    End Property


    Private ReadOnly Property NetSuiteWebService As INetSuiteService
        Get
            Return _NetSuiteWebService
        End Get
    End Property

    Private ReadOnly Property NetSuiteWebServiceCredentials As NetSuiteWebServiceCredential
        Get
            Return _NetSuiteWebServiceCredentials
        End Get
    End Property

    Private ReadOnly Property NetSuiteConnectionString As String
        Get
            Return _NetSuiteConnectionString
        End Get
    End Property

    ' The forms are kept once made: the factory hands out a new form on each call until one is shown.
    Private _ProgressForm As InsightForm(Of ProgressUserControl)
    Private _UploadForm As InsightForm(Of BudgetUploadUserControl)

    Private ReadOnly Property ProgressForm As InsightForm(Of ProgressUserControl)
        Get
            ' A disposed form cannot be shown again, so a disposed progress window is replaced by
            ' a new one on the next access.
            If _ProgressForm Is Nothing OrElse _ProgressForm.IsDisposed Then _ProgressForm = InsightFormFactory.GetFixedInsightForm(Of ProgressUserControl)("Post To NetSuite")
            Return _ProgressForm
        End Get
    End Property

    Private ReadOnly Property UploadForm As InsightForm(Of BudgetUploadUserControl)
        Get
            If _UploadForm Is Nothing OrElse _UploadForm.IsDisposed Then _UploadForm = InsightFormFactory.GetSizeableInsightForm(Of BudgetUploadUserControl)("Post To NetSuite")
            Return _UploadForm
        End Get
    End Property


    Private Property ProgressFormAllowClose As Boolean
        Get
            Return _ProgressFormAllowClose
        End Get
        Set(value As Boolean)
            _ProgressFormAllowClose = value
        End Set
    End Property


    Private Property ProgressViewModel As IProgressViewModel
        Get
            Return _ProgressViewModel
        End Get
        Set(value As IProgressViewModel)
            _ProgressViewModel = value
        End Set
    End Property


    Private Property TokenSource As CancellationTokenSource
        Get
            Return _TokenSource
        End Get
        Set(value As CancellationTokenSource)
            _TokenSource = value
        End Set
    End Property

    Private Property UploadViewModel As IBudgetUploadViewModel
        Get
            Return _UploadViewModel
        End Get
        Set(value As IBudgetUploadViewModel)
            _UploadViewModel = value
        End Set
    End Property


#Region "Methods"

    Public Sub ShowForm()

        ' The dialog's first child control must implement IBudgetUploadView, or this cast throws.
        Dim uploadView As IBudgetUploadView = CType(UploadForm.Controls(0), IBudgetUploadView)

        Me.UploadViewModel = LoadViewModel()
        ' Upload starts UploadAsync and Close closes the dialog, which is what returns ShowDialog
        ' below.
        AddHandler uploadView.Upload, AddressOf UploadAsync
        AddHandler uploadView.Close, AddressOf Close


        uploadView.InitialiseView(Me.UploadViewModel)
        UploadForm.ShowDialog()

    End Sub

#End Region

#Region "Upload Form Controller"

    ''' <summary>
    ''' Only the sheet names of the fetched mappings are kept here; UploadAsync fetches the full
    ''' mappings again for each selected sheet.
    ''' </summary>
    Private Function LoadViewModel() As IBudgetUploadViewModel

        ' Get all sheet mappings
        Dim budgetUploadSheetMappings As IEnumerable(Of SheetMapping) = Me.SheetMappingService.GetSheetMappings(Nothing)

        ' Create a list of Upload Sheets 
        Dim budgetUploadSheets As New List(Of BudgetUploadSheet)
        ' Names are sorted and reduced to one entry each: mappings on sheets "B", "A", "B" give
        ' two entries, "A" and "B". Every entry starts valid, so none is marked invalid.
        For Each sheetName As String In budgetUploadSheetMappings.Select(Function(sm) sm.SheetName).OrderBy(Function(n) n).Distinct()

            Dim budgetUploadSheet As New BudgetUploadSheet(sheetName) With {
                .IsValid = True
                }
            budgetUploadSheets.Add(budgetUploadSheet)

        Next

        ' Create the Upload Sheet Selection Form
        Dim viewModel As New BudgetUploadViewModel With {
            .ShowHiddenCellsCheckbox = False,
            .Sheets = budgetUploadSheets,
            .HideInvalidSheets = True
        }

        Return viewModel

    End Function

    Private Sub Close(sender As Object, e As EventArgs)
        CloseForm(UploadForm)
    End Sub

    ''' <summary>
    ''' Returns True when the summary sheet is created and False when Create throws; that failure is
    ''' only traced, but an exception while building the sheet object is not caught here and reaches
    ''' UploadAsync's general handler.
    ''' </summary>
    Private Function CreateSummarySheet(startDateTime As Date, webServicesCredentials As NetSuiteWebServiceCredential, budgetUploadResults As UploadResults) As Boolean
        CreateSummarySheet = True

        Dim journalPostSummarySheet As UploadSummarySheet = UploadSummarySheet.NewJournalPostingSummarySheet(Me.Application, budgetUploadResults, webServicesCredentials, startDateTime)

        Try
            journalPostSummarySheet.Create()

        Catch ex As Exception
            Trace.WriteLine("Failed to create Journal Upload Summary Sheet: " & ex.Message, "Error")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Used after cancellation or failure: rather than closing the dialog, it clears the uploading
    ''' state, puts the message on the progress model if there is one, closes the progress window
    ''' and makes the hidden dialog visible again so the user can retry.
    ''' </summary>
    Private Sub HandleInterruptedUpload(message As String)
        UploadForm.Cursor = Cursors.Default
        Me.UploadViewModel.Uploading = False
        If Me.ProgressViewModel IsNot Nothing Then
            Me.ProgressViewModel.ProgressMessage = message
            Me.ProgressViewModel.Uploading = False
        End If
        CloseProgressForm()
        UploadForm.Opacity = 100
    End Sub

    Private Function UploadToNetSuiteAsync(journalHeaders As IEnumerable(Of JournalHeader),
                                           progressIndicator As IProgress(Of ProgressReport),
                                           token As CancellationToken) As Threading.Tasks.Task(Of UploadResults)

        ' The upload runs on a thread-pool thread so the UI thread stays responsive; an
        ' OperationCanceledException or any other exception thrown by Upload faults the task and
        ' is rethrown at the Await in UploadAsync.
        Dim task As Threading.Tasks.Task(Of UploadResults) = Threading.Tasks.Task.Run(Function()
                                                                                          Dim uploadManager As New JournalUploadManager(
                                                                                              Me.NetSuiteWebService,
                                                                                              Me.NetSuiteConnectionString, Nothing)
                                                                                          UploadManagerHelper.SetProgressEvents(uploadManager, progressIndicator, token)
                                                                                          Return uploadManager.Upload(journalHeaders)
                                                                                      End Function)
        Return task
    End Function

#End Region

#Region "Form Handlers"

    Private Sub CloseProgressForm()
        ' Setting the flag first stops ProgressForm_FormClosing from cancelling this close;
        ' CloseForm resets it afterwards.
        Me.ProgressFormAllowClose = True
        CloseForm(Me.ProgressForm)
    End Sub

    Private Sub CloseForm(form As Form)
        ' Nothing or an already disposed form is skipped, so a second close call does nothing.
        If form Is Nothing OrElse form.IsDisposed Then Return
        form.Close()
        form = Nothing
        ' Reset after every close, including the upload dialog's, so later user attempts to close
        ' the progress window are intercepted again.
        Me.ProgressFormAllowClose = False
    End Sub

    Private Sub ShowProgressForm(title As String, message As String)

        ' Close requests from the window go to ProgressForm_FormClosing and its Cancel button to
        ' ProgressForm_Cancel; the view model is replaced on every call.
        AddHandler ProgressForm.FormClosing, AddressOf ProgressForm_FormClosing
        Dim view = CType(ProgressForm.Controls(0), IProgressView)
        AddHandler view.Cancel, AddressOf ProgressForm_Cancel
        Me.ProgressViewModel = New ProgressViewModel() With {
                .ProgressBarStyle = ProgressBarStyle.Marquee,
                .ProgressMessage = message,
                .Title = title,
                .Uploading = True
            }
        view.InitialiseView(Me.ProgressViewModel)
        ' Shown modeless and owned by the upload dialog, so UploadAsync keeps running and the
        ' window stays above the dialog.
        ProgressForm.Show(UploadForm)

    End Sub

    ''' <summary>
    ''' Only OK lets UploadAsync continue; the prompt shows the account and role ids from the
    ''' credentials read in the constructor.
    ''' </summary>
    Private Function ShowUploadConfirmation(webservicesCredentials As NetSuiteWebServiceCredential) As DialogResult


        Dim newLine As String = Environment.NewLine
        Dim doubleNewLine As String = newLine & newLine

        Dim result As DialogResult = MessageBox.Show(
            "IMPORTANT: Please check and confirm the following settings." & doubleNewLine &
                $"• NetSuite Account Id: {webservicesCredentials.AccountNumber}" & newLine &
                $"• NetSuite Role Id: {webservicesCredentials.RoleId}" & doubleNewLine &
            "If any settings are incorrect click CANCEL.",
            My.Resources.Messages.Journal_Upload_Confirmation,
            MessageBoxButtons.OKCancel,
            MessageBoxIcon.Error)

        Return result

    End Function

    Private Sub ProgressForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' Attempt to allow cancel
        ' cf. ProgressForm_Cancel
        If Me.ProgressFormAllowClose = True Then
            Return
        End If

        ' The window never closes on a user's request; it stays until the upload ends and the code
        ' closes it.
        e.Cancel = True

        ' Cancellation is requested at most once: CancelUpload clears Uploading, so a second close
        ' attempt does nothing.
        If Me.ProgressViewModel.Uploading AndAlso Me.TokenSource IsNot Nothing AndAlso Not Me.TokenSource.IsCancellationRequested Then
            CancelUpload()
        End If

    End Sub

    Private Sub ProgressForm_Cancel(sender As Object, e As EventArgs)
        CancelUpload()
    End Sub

    Private Sub CancelUpload()
        ' TokenSource is set in UploadAsync before the progress window opens, so it exists
        ' whenever Cancel can be pressed. This only signals the token; the window keeps showing
        ' the cancelling message until the awaited upload stops.
        Me.TokenSource.Cancel()
        Me.ProgressViewModel.Uploading = False
        Me.ProgressViewModel.ProgressMessage = My.Resources.Messages.Cancelling
    End Sub

#End Region


    ''' <summary>
    ''' Runs on the UI thread, because Progress(Of T) posts reports to the context it was created on
    ''' in UploadAsync. Empty title and message texts leave the previous values in place.
    ''' </summary>
    Private Sub ReportProgress(progressStatus As ProgressReport)
        Dim total As Integer = progressStatus.Total
        Dim value As Integer = progressStatus.Value
        If Not String.IsNullOrEmpty(progressStatus.Title) Then
            Me.ProgressViewModel.Title = progressStatus.Title
        End If
        If Not String.IsNullOrEmpty(progressStatus.Message) Then
            Me.ProgressViewModel.ProgressMessage = progressStatus.Message
        End If
        If Not String.IsNullOrEmpty(progressStatus.Message2) Then
            Me.ProgressViewModel.ProgressMessage2 = progressStatus.Message2
        End If
        ' For block style Index is first set to value + 1 (value 3 of total 10 gives 4) or, when
        ' value equals total, to total and then total - 1 (10 of 10 gives 10, then 9); the
        ' assignment after this block then sets it to value in every case.
        If progressStatus.Style = ProgressBarStyle.Blocks Then
            If value > 0 Then
                If value + 1 <= progressStatus.Total Then
                    Me.ProgressViewModel.Index = value + 1
                Else
                    If value = progressStatus.Total Then
                        ' set to total so that status changes (eg exports autofilter optimisation)
                        Me.ProgressViewModel.Index = value
                        Me.ProgressViewModel.Index = value - 1
                    End If
                End If
            End If
        End If
        Me.ProgressViewModel.Index = value
        Me.ProgressViewModel.Total = total

        ' Enabled from the report decides Uploading, which ProgressForm_FormClosing checks before
        ' cancelling.
        Me.ProgressViewModel.Uploading = progressStatus.Enabled
        Me.ProgressViewModel.ProgressBarStyle = progressStatus.Style

    End Sub

    ''' <summary>
    ''' Async Sub because it handles the view's Upload event; nothing awaits it, so every exception
    ''' must be caught here.
    ''' </summary>
    Private Async Sub UploadAsync(sender As Object, e As EventArgs)

        Dim startDateTime As DateTime = DateTime.Now
        ' Opacity 0 hides the dialog without closing it, so ShowDialog keeps waiting; the Finally
        ' block restores it.
        UploadForm.Opacity = 0
        Cursor.Current = Cursors.WaitCursor
        Try
            ' The view model is cast to IBudgetUpload to read the user's selection; the query is
            ' evaluated by the loop below.
            Dim selectedSheets As IEnumerable(Of BudgetUploadSheet) =
                    CType(UploadViewModel, IBudgetUpload).Sheets.Where(Function(s) s.Selected)

            Dim selectedSheetMappings As New List(Of SheetMapping)
            For Each sheet As BudgetUploadSheet In selectedSheets
                selectedSheetMappings.AddRange(Me.SheetMappingService.GetBySheetName(sheet.Name))
            Next
            ' Zero mappings arise when no sheet is selected or the selected sheets have no
            ' mappings.
            If selectedSheetMappings.Count > 0 Then

                If ShowUploadConfirmation(NetSuiteWebServiceCredentials) <> DialogResult.OK Then

                    Cursor.Current = Cursors.Default
                    ' Leaving the Try with GoTo still runs Finally, so the dialog becomes visible
                    ' again and stays open.
                    GoTo Exit_Sub

                End If

                Dim converter As New SheetMappingConverter(Me.Application)

                ' Conversion runs on the UI thread before the progress window opens; an exception
                ' here reaches the general handler.
                Dim journalHeaders As IEnumerable(Of JournalHeader) = converter.ConvertToEntities(Of JournalHeader)(selectedSheetMappings)

                Cursor.Current = Cursors.Default
                ' A new source per upload, because a cancelled token stays cancelled.
                Me.TokenSource = New CancellationTokenSource()
                ShowProgressForm(
                    My.Resources.Messages.Connecting_To_Netsuite, "")

                ' Created on the UI thread so each report runs ReportProgress there.
                Dim progressIndicator As New Progress(Of ProgressReport)(AddressOf ReportProgress)

                Dim uploadResults As UploadResults =
                    Await UploadToNetSuiteAsync(journalHeaders, progressIndicator, Me.TokenSource.Token)

                ' When Upload returns Nothing no summary is made, but both windows still close.
                If uploadResults IsNot Nothing Then
                    Me.Application.StatusBar = My.Resources.Messages.Generating_Summary_Sheet

                    ' The sheet reactivation and completion message happen only when the summary
                    ' sheet could not be created.
                    If Not CreateSummarySheet(startDateTime, NetSuiteWebServiceCredentials, uploadResults) Then
                        Me.Application.ActiveSheet.Activate()
                        MessageBox.Show("Journal Posting Complete.", Configuration.AppSettingshelpers.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
                CloseProgressForm()
                ' Closing the dialog returns ShowDialog in ShowForm.
                CloseForm(UploadForm)

            Else
                XDIFMsgBox.ShowMsg("No sheet mappings selected")
            End If

        Catch ex As OperationCanceledException
            ' After cancellation or an error the dialog stays open for another attempt; only
            ' errors are shown to the user.
            HandleInterruptedUpload("Cancelled")
            Trace.WriteLine("Journal Posting Cancelled")
        Catch ex As Exception
            HandleInterruptedUpload("Error")
            Trace.WriteLine("Journal Upload Exception - " & ex.Message)
            XDIFMsgBox.ShowExAsync(New AggregateException("Journal Posting Failed", ex))
        Finally
            UploadForm.Opacity = 100
            ' Runs on every path, including success after both forms have closed.
            Me.Application.StatusBar = Nothing
        End Try
Exit_Sub:
        Return

    End Sub

End Class
