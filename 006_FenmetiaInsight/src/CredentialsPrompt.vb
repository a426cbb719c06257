Imports System.Globalization
Imports System.Threading
Imports Fenmetia.Insight.Configuration

''' <summary>
''' One shared license checker serves the whole process: the load handler hands it to
''' LicenceService, and the tray Exit item terminates it.
''' </summary>
Public Class CredentialsPrompt : Implements ICredentialsView

    Private ReadOnly Shared _licenseChecker As LicenseChecker = New LicenseChecker

    ''' <summary>
    ''' The shared constructor runs once, before the first form is built, so the named-pipe services
    ''' are open and the culture is chosen before any window appears.
    ''' </summary>
    Shared Sub New()
        ' Open service channels necessary to
        ' have an instance of Insight running
        HelperFunctions.OpenServiceChannels()

        ' Select the application locale
        Dim culture As String = RegistryManager.OverrideCulture

        ' A blank or whitespace override leaves the operating system culture in place. A value
        ' such as "fr-FR" sets the current thread and the defaults for new threads to that
        ' culture.
        If Not String.IsNullOrWhiteSpace(culture) Then
            Dim cultureInfo As New CultureInfo(culture)
            Thread.CurrentThread.CurrentCulture = cultureInfo
            CultureInfo.DefaultThreadCurrentCulture = cultureInfo
            CultureInfo.DefaultThreadCurrentUICulture = cultureInfo
        End If
        ' The UI culture always follows the formatting culture. With no override, resources are
        ' therefore picked from the machine's formatting culture.
        Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture
    End Sub

    Private Shared _instance As CredentialsPrompt

    Public Shared ReadOnly Property Instance As CredentialsPrompt
        Get
            Return _instance
        End Get
    End Property

    Public Sub New()
        ' The most recently constructed form becomes Instance.
        _instance = Me

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Stays 1 until PromptForCredentials supplies a number, and OK stores the credentials under
    ''' whatever number was last prompted for.
    ''' </summary>
    Private _currentConnectionNumber As Integer = 1
    Private _credentials As Credentials

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        ' The password is encrypted before it is stored, so both ConnectionManager and the
        ' Credentials property only ever see the encrypted form.
        _credentials = New Credentials(Me.UserNameTextBox.Text, Encryption.EncryptString(Me.PasswordTextBox.Text))
        ConnectionManager.SetCredentials(_currentConnectionNumber, _credentials, True)
        ' The form is hidden, not closed, so the same instance can be popped up again for the next
        ' prompt.
        Me.MinimizeToTray()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        ' Cleared so that a cancelled prompt reads back as Nothing through Credentials.
        _credentials = Nothing
        Me.MinimizeToTray()
    End Sub

    ''' <summary>
    ''' Hiding the form leaves the tray icon as the only visible part, and that icon stays visible
    ''' even after PopFromTray.
    ''' </summary>
    Private Sub MinimizeToTray()
        Me.WindowState = FormWindowState.Minimized
        Me.Visible = False
        Me.NotifyIcon.Visible = True
    End Sub

    Friend Sub PopFromTray()
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ' The license checker is terminated before the form closes.
        _licenseChecker.Terminate(True)
        Me.Close()
    End Sub

    Private Sub CredentialsPrompt_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.Text = My.Settings.AppName
            Me.NotifyIcon.Text = My.Settings.AppName

            ' Clear stored configuration
            ConfigurationManager.Reset()

            ' Load the initial connection file
            Dim result As Boolean = HelperFunctions.ReloadConnectionFile()
            ' Runs after the reload so the connection manager reads the freshly loaded file.
            ConnectionManager.LoadFromConfigurationManager()

            ' The cache receives this form as its view, so cache lookups that need input can call
            ' PromptForCredentials.
            CredentialsService.CredentialsCache = New CredentialsCache(Me)
            LicenceService.LicenseChecker = _licenseChecker

            ' The failed-load check is made only after the services are wired. The exception goes
            ' to the catch block, which shows the message and closes the form.
            If Not result Then
                Throw New InsightException(
                            String.Format(My.Resources.Messages.Error_Loading_Cannot_Load_Connection_File,
                                          My.Settings.AppName))
            End If

            ' Under a debugger the window is shown at once; otherwise the form starts hidden in
            ' the tray.
            If Debugger.IsAttached Then
                PopFromTray()
            Else
                Me.MinimizeToTray()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Settings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub

    Public Sub PromptForCredentials(connectionNo As Integer) Implements ICredentialsView.PromptForCredentials
        CredentialsPromptLabel.Text = String.Format(My.Resources.Messages.Please_Enter_Credentials, connectionNo)
        _currentConnectionNumber = connectionNo
        PopFromTray()
    End Sub

    Public ReadOnly Property Credentials As Credentials Implements ICredentialsView.Credentials
        Get
            Return _credentials
        End Get
    End Property

    ''' <summary>
    ''' False while the form sits in the tray.
    ''' </summary>
    Public ReadOnly Property IsShowing As Boolean Implements ICredentialsView.IsShowing
        Get
            Return MyBase.Visible
        End Get
    End Property
End Class
