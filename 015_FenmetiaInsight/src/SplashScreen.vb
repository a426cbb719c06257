' Shows one shared splash form, either as a modal closable dialog or as a borderless form over the
' Excel window. Progress and Status write through to that instance and repaint at once, and
' CloseSplash closes it. On load, the form picks up an optional custom image from the install
' folder, centres itself on Excel and shows licence and build expiry warnings.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Configuration.RegistryManager
Imports System.IO

Namespace Fenmetia.Insight
Friend NotInheritable Class SplashScreen
#Region "Private Members"
    Private Shared _instance As SplashScreen
    Private Shared _showClose As Boolean
    Private _customSplash As Bitmap
#End Region

#Region "Accessors"
    ''' <summary>
    ''' Progress and Status use _instance directly, so ShowSplash must have run before either is
    ''' read or set.
    ''' </summary>
    Friend Shared Property Progress As Integer
        Get
            Return _instance.ProgressBar1.Value
        End Get
        Set(ByVal value As Integer)
            _instance.ProgressBar1.Value = value
            ' Refresh repaints right away, so the new value shows even while the calling thread
            ' keeps the message loop busy.
            _instance.Refresh()
        End Set
    End Property

    Friend Shared Property Status As String
        Get
            Return _instance.LabelStatus.text
        End Get
        Set(ByVal value As String)
            _instance.LabelStatus.Text = value
            _instance.Refresh()
        End Set
    End Property

    Friend Shared ReadOnly Property SplashShowing As Boolean
        Get
            ' This is false before the first ShowSplash, until the window handle exists, and once
            ' the form is hidden.
            Return _instance IsNot Nothing AndAlso _instance.IsHandleCreated AndAlso _instance.Visible
        End Get
    End Property
#End Region

#Region "Public Shared Methods"
    ''' <summary>
    ''' Show splash screen
    ''' </summary>
    Friend Shared Sub ShowSplash(ByVal showClose As Boolean)
        _instance = New SplashScreen
        _showClose = showClose
        ' In the closable case, ShowDialog blocks until the user closes the form, and the form is
        ' disposed straight after.
        If _showClose Then
            _instance.ShowDialog()
            _instance.Dispose()
         Else
            _instance.FormBorderStyle = FormBorderStyle.None
            _instance.ShowUsingExcelContext(ExcelWindow.GetWin32Window)
        End If
        ' DoEvents pumps pending messages so the non-modal form paints before the caller goes on;
        ' Sleep(0) then yields the rest of the time slice.
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(0)
    End Sub

    Private Shared Function ReadyToClose() As Boolean
        Return True
    End Function

    Friend Shared Sub CloseSplash()
        Dim ready As Boolean = ReadyToClose()
        If _instance IsNot Nothing Then
            ' ReadyToClose returns True, so the form closes whenever an instance exists.
            If ready Then
                _instance.Close()
            End If
        End If
    End Sub
#End Region

    Private Sub Splash2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BackColor = Color.LightGray
        LabelStatus.Parent = PictureBox1
        Text = "About " & AppSettingshelpers.ProductName

        Dim newpath As String = InstallPath & "\Splash.png"
        If File.Exists(newpath) Then
            ' The image is copied and the file-backed bitmap disposed so the file is not held
            ' open; the copy is released in the Disposed handler.
            Using loaded As New Bitmap(newpath)
                _customSplash = New Bitmap(loaded)
            End Using
            PictureBox1.BackgroundImage = _customSplash
        End If
        ' The status label is hidden in the closable dialog mode.
        LabelStatus.Visible = Not _showClose

        ' This goes through the shared Progress property, which works here because ShowSplash
        ' assigned _instance before the form loaded.
        Progress = 33
        LabelStatus.Text = ResourceHelper.GetString("Messages\Activation", "Inital_Message")

        ' For example, with an Excel centre X of 960 and a width of 400, Left is 760. CInt rounds
        ' halves to even, so a width of 401 also gives 200.
        Left = ExcelWindow.CentreX() - CInt(Width / 2)
        Top = ExcelWindow.CentreY() - CInt(Height / 2)
        SetExpiryText()
    End Sub

    Private Sub SplashScreen_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        If _customSplash IsNot Nothing Then
            _customSplash.Dispose()
            _customSplash = Nothing
        End If
    End Sub

    Private Sub SetExpiryText()
        LabelExpiryWarning.Text = ""
        ' Only the first licence is checked; with none, the label stays empty and no build expiry
        ' line is added.
        Dim licenseInfo As LicenseInfo = ConfigurationManager.Instance.LicenseInfos.FirstOrDefault
        If licenseInfo IsNot Nothing Then
            If LicenseHelper.IsExpiring(licenseInfo) Then
                Dim daysRemaining As Integer = LicenseHelper.DaysRemaining(licenseInfo)
                Dim expiryDate = $"{licenseInfo.ExpiryDate.ToShortDateString} ({ daysRemaining } days) "
                LabelExpiryWarning.Text = $"License expires: {expiryDate}"
                ' An expired licence replaces the "expires" wording but keeps the same date and
                ' day count.
                If LicenseHelper.HasExpired(licenseInfo, DateTime.Now, Globals.ApplicationInformation.Version) Then
                    LabelExpiryWarning.Text = $"License expired: {expiryDate}"
                End If
            End If

            If Globals.ApplicationInformation.ExpiryDate.HasValue Then
                LabelExpiryWarning.Text &= $"{Environment.NewLine}{Globals.ApplicationInformation.ToBuildExpiryText}"
            End If
        End If
    End Sub

End Class

End Namespace
