Imports System.IO
Imports System.ComponentModel
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
''' <summary>
''' Edits the configuration (.con) file the add-in runs on: its connections, licence, extra file
''' paths, features, email server and password. The two designer files hold the controls of two
''' versions of the dialog; the fields the older one (ConfigurationDialog.2.Designer.vb) lacks are
''' declared here. Nothing changes on disk until OK.
''' </summary>
Partial Class ConfigurationDialog

    ''' <summary>
    ''' Container for the form's components, disposed together with the form in Dispose.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets the Handles clauses below hook these controls' events; InitializeComponent
    ''' creates the controls.
    ''' </summary>
    Friend WithEvents OptionsTableLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents MaxRecords As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CopyButton As System.Windows.Forms.Button
    Friend WithEvents ManagedByAdminLabel As System.Windows.Forms.Label
    Friend WithEvents ConnectionPassword As System.Windows.Forms.TextBox
    Friend WithEvents AuthenticationTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents AuthenticationTypeBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents UserNameTableLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents UserNamelPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents PasswordTableLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ConnectionPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents PasswordPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents AdvancedButton As System.Windows.Forms.Button
    Friend WithEvents ConnNo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Description As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OnlineTermsLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents PrivacyStatementLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents ModifyButton As System.Windows.Forms.Button
    Friend WithEvents MoveDownButton As System.Windows.Forms.Button
    Friend WithEvents MoveUpButton As System.Windows.Forms.Button
    Friend WithEvents NameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FilePathColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FullFilePath As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IsEnabledColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FeaturesLabel As System.Windows.Forms.Label
    Friend WithEvents FeaturesFlowLayoutPanel As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents EmailSettingsTabPage As System.Windows.Forms.TabPage
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TestAutomationButton As System.Windows.Forms.Button
    Friend WithEvents SMTPServerSettingsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents HostNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents PortNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents CredentialsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents EnableSSLCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CurrentUserRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents SpecifyCredentialsRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents AutoPasswordTableLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents AutoPasswordPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents AutoPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents AutoUserNameTableLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents AutoUserNameLabel As System.Windows.Forms.Label
    Friend WithEvents AutoUserNamePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents SMTPUserNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SMTPPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents ToolTipLogin As System.Windows.Forms.ToolTip
    Friend WithEvents ChangeConfigurationFileContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ChangeAsCurrentUserToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChangeAsAdminToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearAdminSettingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTipAuto As System.Windows.Forms.ToolTip
    Friend WithEvents ModifyContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ModifyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertToRelativeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertToAbsolutePathToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AddFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' The one dialog that Instance hands out.
    ''' </summary>
    Private Shared _instance As ConfigurationDialog

    ''' <summary>
    ''' Nothing when the dialog loaded with no file name; SaveConfiguration then creates a file at
    ''' the path in ConnectionFileNameTextBox.
    ''' </summary>
    Private _file As ConfigurationFile
    ''' <summary>
    ''' The file's root, or a new one; SaveConfiguration writes every section into it before saving.
    ''' </summary>
    Private _root As RootInfo
    ''' <summary>
    ''' The dialog edits these working copies. They reach _root only in SaveConfiguration, so
    ''' closing with No leaves the file on disk unchanged.
    ''' </summary>
    Private _connections As NamedConfigurationNodeCollection(Of ConnectionInfo)
    Private _filePaths As BindingList(Of FilePathInfo)
    Private _licenses As NamedConfigurationNodeCollection(Of LicenseInfo)
    Private _features As NamedConfigurationNodeCollection(Of FeatureInfo)
    ''' <summary>
    ''' Read directly, but set through IsDirty, so changes made while loading do not count.
    ''' </summary>
    Private _isDirty As Boolean
    ''' <summary>
    ''' True only inside LoadConfiguration, while filling the controls raises change events.
    ''' </summary>
    Private _isLoading As Boolean
    ''' <summary>
    ''' The value a box held when it was entered, put back when the text typed is refused on
    ''' leaving.
    ''' </summary>
    Private _connectionNoOnEnter As Integer
    Private _timeoutOnEnter As Integer

    Public Sub New()
        InitializeComponent()
        ' A value outside a box's range (a timeout of -1 for the provider's default, no maximum
        ' number of records) shows as the nearest value the box takes.
        For Each box In {Timeout, MaxRecords, ConnectionNo}
            ' For example, a bound timeout of -1 with the box's range of 0 to 999 shows Min(999,
            ' Max(0, -1)) = 0.
            AddHandler box.DataBindings("Value").Format, Sub(s, e) e.Value = Math.Min(box.Maximum, Math.Max(box.Minimum, Convert.ToDecimal(e.Value)))
        Next
    End Sub

    ''' <summary>
    ''' The dialog; a new one once the last was closed and disposed (SharedCallbacks.Configure
    ''' disposes it after use).
    ''' </summary>
    Public Shared ReadOnly Property Instance As ConfigurationDialog
        Get
            ' IsDisposed catches a dialog that was closed and disposed while its reference is
            ' still held.
            If _instance Is Nothing OrElse _instance.IsDisposed Then _instance = New ConfigurationDialog()
            Return _instance
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' Components are disposed only on an explicit Dispose; the base call in Finally runs
            ' even if that throws.
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' All of this dialog's texts come from the "Configuration" resource set.
    ''' </summary>
    Private Shared Function GetString(key As String) As String
        Return ResourceHelper.GetString("Configuration", key)
    End Function

    Private Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)
            ' Changes made while loading are ignored, so filling the controls does not leave the
            ' dialog marked as changed.
            If Not _isLoading Then _isDirty = value
        End Set
    End Property

#Region "Load"

    Private Sub ConfigurationDialog_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = AppSettingshelpers.ProductName & " Configuration"
        ' Starts from the file that RegistryManager.ConfigurationFile names.
        LoadConfiguration(RegistryManager.ConfigurationFile)
    End Sub

    ''' <summary>
    ''' Reads the configuration file (its encrypted sections when it has a password) and the data
    ''' providers, and fills every tab.
    ''' </summary>
    Private Sub LoadConfiguration(fileName As String)
        ' Set before anything is filled, so the change events raised below leave IsDirty false.
        ' Finally clears it even when loading throws.
        _isLoading = True
        Try
            ConnectionFileNameTextBox.Text = fileName
            ManagedByAdminLabel.Text = GetString("Managed_By_Administrator")
            ' Shown when the machine-wide registry value exists, which IsSetByAdministrator
            ' checks.
            ManagedByAdminLabel.Visible = IsSetByAdministrator()

            ' With no file name, no file is read and the dialog starts from an empty RootInfo.
            _file = If(String.IsNullOrEmpty(fileName), Nothing, ConfigurationManager.GetConfigurationFile(fileName, True))
            _root = If(_file Is Nothing, New RootInfo(), _file.RootInfo)

            ' A stored password means every section is read from its encrypted form.
            Dim password = If(_root.Password Is Nothing, Nothing, _root.Password.DecryptedPassword)
            ' Setting the box raises PasswordProtectCheckbox_CheckedChanged, whose change to
            ' IsDirty is ignored while loading; the password texts are filled after it.
            PasswordProtectCheckbox.Checked = password IsNot Nothing
            PasswordTextBox.Text = password
            ConfirmTextBox.Text = password
            PasswordTextBox.Enabled = PasswordProtectCheckbox.Checked
            ConfirmTextBox.Enabled = PasswordProtectCheckbox.Checked

            If password IsNot Nothing Then
                ' Each section is decrypted with the password; a section that is absent becomes an
                ' empty collection.
                _connections = New NamedConfigurationNodeCollection(Of ConnectionInfo)(CType(If(_root.EncryptedConnections?.GetData(password), New ConfigurationNodeCollection(Of ConnectionInfo)()), IEnumerable(Of ConnectionInfo)))
                _licenses = New NamedConfigurationNodeCollection(Of LicenseInfo)(CType(If(_root.EncryptedLicenses?.GetData(password), New ConfigurationNodeCollection(Of LicenseInfo)()), IEnumerable(Of LicenseInfo)))
                ' The file paths go into a BindingList, so adding and removing through
                ' FilePathBindingSource updates the grid.
                _filePaths = New BindingList(Of FilePathInfo)(If(_root.EncryptedFilePaths?.GetData(password), New ConfigurationNodeCollection(Of FilePathInfo)()).ToList())
                _features = New NamedConfigurationNodeCollection(Of FeatureInfo)(CType(If(_root.EncryptedFeatures?.GetData(password), New ConfigurationNodeCollection(Of FeatureInfo)()), IEnumerable(Of FeatureInfo)))
                ' Only the first saved email server is used; having none gives the defaults that
                ' LoadSmtpSettings sets.
                LoadSmtpSettings(_root.EncryptedSMTPSettings?.GetData(password)?.FirstOrDefault())
            Else
                ' An unprotected file keeps plain sections; an absent one becomes an empty array.
                _connections = New NamedConfigurationNodeCollection(Of ConnectionInfo)(CType(If(_root.Connections, New ConnectionInfo() {}), IEnumerable(Of ConnectionInfo)))
                _licenses = New NamedConfigurationNodeCollection(Of LicenseInfo)(CType(If(_root.Licenses, New LicenseInfo() {}), IEnumerable(Of LicenseInfo)))
                _filePaths = New BindingList(Of FilePathInfo)(If(_root.FilePaths, New FilePathInfo() {}).ToList())
                _features = New NamedConfigurationNodeCollection(Of FeatureInfo)(CType(If(_root.Features, New FeatureInfo() {}), IEnumerable(Of FeatureInfo)))
                LoadSmtpSettings(_root.SMTPSettings)
            End If

            ' The data providers come from the providers file.
            Dim providers = ConfigurationManager.GetConfigurationFile(RegistryManager.ProviderFile, True)
            ' A providers file that is absent leaves the provider list empty.
            DataProvider.DataSource = If(providers?.RootInfo.DataProviders, {}).ToList()

            ' The box shows each pair's text (DisplayMember) and binds the AuthenticationType key
            ' (ValueMember).
            AuthenticationTypeBindingSource.DataSource = New List(Of KeyValuePair(Of AuthenticationType, String)) From {
                New KeyValuePair(Of AuthenticationType, String)(AuthenticationType.Windows, GetString("Windows_Authentication")),
                New KeyValuePair(Of AuthenticationType, String)(AuthenticationType.Database, GetString("UserName_Password_Authentication"))}
            AuthenticationTypeComboBox.DisplayMember = "Value"
            AuthenticationTypeComboBox.ValueMember = "Key"

            ' Sorted before binding, so the grid starts in connection-number order.
            SortConnections()
            ConnectionsBindingSource.DataSource = _connections
            FilePathBindingSource.DataSource = _filePaths
            ' LoadFeatures replaces _features with the merged list, so it must run after the
            ' sections are read.
            LoadLicense()
            LoadFeatures()
            UpdateConnectionDetails()
            UpdateFilePathButtons()
        Finally
            _isLoading = False
        End Try
        ' Reached only when loading succeeds, so a freshly loaded file starts as unchanged.
        _isDirty = False
    End Sub

    Private Sub LoadSmtpSettings(settings As SMTPSettingsInfo)
        HostNameTextBox.Text = settings?.Server
        ' No settings, or a port of 0 or less, gives 25; a port above 65535 shows as 65535, so
        ' 70000 becomes 65535.
        PortNumericUpDown.Value = If(settings Is Nothing OrElse settings.Port <= 0, 25, Math.Min(settings.Port, 65535))
        ' SSL is on unless saved settings turn it off.
        EnableSSLCheckBox.Checked = settings Is Nothing OrElse settings.EnableSsl
        ' The credentials option is chosen only when a user name was saved; otherwise the current
        ' user's credentials are chosen.
        SpecifyCredentialsRadioButton.Checked = settings IsNot Nothing AndAlso Not String.IsNullOrEmpty(settings.UserName)
        CurrentUserRadioButton.Checked = Not SpecifyCredentialsRadioButton.Checked
        SMTPUserNameTextBox.Text = settings?.UserName
        SMTPPasswordTextBox.Text = settings?.Password
    End Sub

    ''' <summary>
    ''' Shows the first licence: its customer, expiry and users, or why it is not valid.
    ''' </summary>
    Private Sub LoadLicense()
        ' Only the first licence is shown, even when the file has several.
        Dim license = _licenses.FirstOrDefault()
        If license Is Nothing Then
            CustomerName.Text = String.Empty
            ExpiryDate.Text = String.Empty
            UserCount.Text = String.Empty
        ElseIf Not LicenseHelper.HasValidName(license) OrElse Not LicenseHelper.HasValidCustomer(license) Then
            CustomerName.Text = GetString("Invalid_License_File")
            ExpiryDate.Text = String.Empty
            UserCount.Text = String.Empty
        Else
            CustomerName.Text = license.Customer.Name
            ' ToShortDateString uses the current culture's date format.
            ExpiryDate.Text = license.ExpiryDate.ToShortDateString()
            UserCount.Text = license.MaxUserCount.ToString()
        End If
    End Sub

    ''' <summary>
    ''' One check box per feature of the feature file, as the configuration file sets it where it
    ''' names it (FeatureManager.MergeFeatures); checked is visible.
    ''' </summary>
    Private Sub LoadFeatures()
        ' The feature file's features, or Nothing when that file cannot be found.
        Dim defaults = ConfigurationManager.GetConfigurationFile(RegistryManager.FeatureFile, True)?.RootInfo.Features
        ' When MergeFeatures returns Nothing, the features read from the configuration file stay
        ' as they are.
        _features = New NamedConfigurationNodeCollection(Of FeatureInfo)(If(FeatureManager.MergeFeatures(defaults, _features), _features.ToArray()))
        FeaturesFlowLayoutPanel.Controls.Clear()
        For Each feature In _features
            ' Tag links each box to its FeatureInfo so the handler below changes the right one;
            ' the description shows when there is one.
            Dim box As New CheckBox With {.Text = If(String.IsNullOrEmpty(feature.Description), feature.Name, feature.Description), .Checked = feature.IsVisible, .Tag = feature, .AutoSize = True}
            AddHandler box.CheckedChanged, Sub(s, e)
                                               ' Writes to the FeatureInfo in _features at once, so
                                               ' the ticks are already in the working copy that
                                               ' SaveConfiguration saves.
                                               DirectCast(DirectCast(s, CheckBox).Tag, FeatureInfo).IsVisible = DirectCast(s, CheckBox).Checked
                                               IsDirty = True
                                           End Sub
            FeaturesFlowLayoutPanel.Controls.Add(box)
        Next
    End Sub

    Private Shared Function IsSetByAdministrator() As Boolean
        Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegistryManager.KeyPath, False)
            ' Opened read-only; an absent key or value means no machine-wide path is set.
            Return key IsNot Nothing AndAlso key.GetValue("ConfigurationFile") IsNot Nothing
        End Using
    End Function

#End Region

#Region "Connections"

    Private Sub SortConnections()
        ' The same collection is cleared and refilled rather than replaced, so whatever is bound
        ' to it keeps the same list.
        Dim sorted = _connections.OrderBy(Function(c) c.ConnectionNo).ToList()
        _connections.Clear()
        For Each connection In sorted
            _connections.Add(connection)
        Next
    End Sub

    Private Sub NewButton_Click(sender As Object, e As EventArgs) Handles NewButton.Click
        ' The first listed provider is the default; Nothing when there are none.
        Dim provider = TryCast(DataProvider.Items.Cast(Of Object)().FirstOrDefault(), DataProviderInfo)
        Dim connection As New ConnectionInfo With {
            .ConnectionNo = If(_connections.Count = 0, 1, _connections.Max(Function(c) c.ConnectionNo) + 1),
            .DataProviderName = provider?.Name,
            .AuthenticationType = AuthenticationType.Windows}
        ' Added through the binding source so the grid shows it, then made current so the detail
        ' panel shows it.
        ConnectionsBindingSource.Add(connection)
        ConnectionsBindingSource.Position = ConnectionsBindingSource.IndexOf(connection)
        IsDirty = True
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As EventArgs) Handles DeleteButton.Click
        Dim connection = TryCast(ConnectionsBindingSource.Current, ConnectionInfo)
        If connection Is Nothing Then
            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Remove"))
        ElseIf MessageBox.Show(Me, String.Format(GetString("Confirm_Remove_Connection"), connection.ConnectionNo, connection.Description), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ConnectionsBindingSource.RemoveCurrent()
            IsDirty = True
        End If
    End Sub

    Private Sub TestButton_Click(sender As Object, e As EventArgs) Handles TestButton.Click
        Dim info = TryCast(ConnectionsBindingSource.Current, ConnectionInfo)
        ' Nothing is tested when there is no current connection.
        If info Is Nothing Then Return
        ' Pushes pending edits into info, so the test uses what the dialog shows, saved or not.
        ConnectionsBindingSource.EndEdit()
        ' The connection finds its data provider among the configuration's, which nothing has
        ' loaded before activation: the ones this dialog lists stand in for those missing.
        Dim providers = ConfigurationManager.Instance.DataProviderInfos
        ' Only providers whose names the configuration lacks are added, so its own entries are
        ' kept.
        providers.AddRange(DataProvider.Items.Cast(Of DataProviderInfo)().Where(Function(p) Not providers.Contains(p.Name)))
        Dim previous = Cursor
        Try
            Cursor = Cursors.WaitCursor
            ConnectionManager.TestConnection(New Connection(info), info.UserName, info.DecryptedPassword)
            MessageBox.Show(Me, String.Format("Connection {0} tested successfully.", info.ConnectionNo), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            ' The cursor is restored whether the test passes or throws.
            Cursor = previous
        End Try
    End Sub

    Private Sub ConnectionsBindingSource_CurrentChanged(sender As Object, e As EventArgs) Handles ConnectionsBindingSource.CurrentChanged
        UpdateConnectionDetails()
    End Sub

    ''' <summary>
    ''' Enables the detail panel for the current connection; the user name and password apply
    ''' only to user name and password authentication.
    ''' </summary>
    Private Sub UpdateConnectionDetails()
        Dim connection = TryCast(ConnectionsBindingSource.Current, ConnectionInfo)
        Dim hasConnection = connection IsNot Nothing
        ' With no current connection, every detail panel and every button that needs a connection
        ' is disabled.
        For Each control As Control In {AttributesTableLayoutPanel, TableLayoutPanel1, OptionsTableLayoutPanel, DeleteButton, TestButton, CopyButton, AdvancedButton}
            control.Enabled = hasConnection
        Next
        ' Windows authentication needs no user name or password, so those boxes are disabled for
        ' it; any other type enables them.
        Dim usesCredentials = hasConnection AndAlso connection.AuthenticationType <> AuthenticationType.Windows
        UserName.Enabled = usesCredentials
        ConnectionPassword.Enabled = usesCredentials
    End Sub

    Private Sub AuthenticationTypeComboBox_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles AuthenticationTypeComboBox.SelectionChangeCommitted
        ' Commits the new type to the ConnectionInfo first, because UpdateConnectionDetails reads
        ' it from there.
        ConnectionsBindingSource.EndEdit()
        UpdateConnectionDetails()
        IsDirty = True
    End Sub

    Private Sub ConnectionNo_Enter(sender As Object, e As EventArgs) Handles ConnectionNo.Enter
        ' Kept for ConnectionNo_Leave to put back; selecting the text lets the user type over it.
        _connectionNoOnEnter = CInt(ConnectionNo.Value)
        ConnectionNo.Select(0, ConnectionNo.Text.Length)
    End Sub

    Private Sub ConnectionNo_TextChanged(sender As Object, e As EventArgs) Handles ConnectionNo.TextChanged
        IsDirty = True
    End Sub

    ''' <summary>Any other edit is a change Close asks to save.</summary>
    Private Sub Setting_Changed(sender As Object, e As EventArgs) Handles Desc.TextChanged, Server.TextChanged, Database.TextChanged, UserName.TextChanged, ConnectionPassword.TextChanged, MaxRecords.TextChanged, DataProvider.SelectionChangeCommitted,
            HostNameTextBox.TextChanged, PortNumericUpDown.TextChanged, EnableSSLCheckBox.CheckedChanged, SpecifyCredentialsRadioButton.CheckedChanged, SMTPUserNameTextBox.TextChanged, SMTPPasswordTextBox.TextChanged, PasswordTextBox.TextChanged
        IsDirty = True
    End Sub

    ''' <summary>
    ''' A connection number must be unique: a number another connection has is refused and the old
    ''' one put back. The list is kept in number order.
    ''' </summary>
    Private Sub ConnectionNo_Leave(sender As Object, e As EventArgs) Handles ConnectionNo.Leave
        Dim connection = TryCast(ConnectionsBindingSource.Current, ConnectionInfo)
        If connection Is Nothing Then Return
        Dim number As Integer
        ' Refuses text that is not a number, a number below 1, or a number another connection has.
        ' With connections 1 and 2, changing 2 to 1 is refused and 2 comes back.
        If Not Integer.TryParse(ConnectionNo.Text, number) OrElse number < 1 OrElse
           _connections.Any(Function(c) c IsNot connection AndAlso c.ConnectionNo = number) Then
            XDIFMsgBox.ShowMsg(String.Format(ResourceHelper.GetString("Messages\Connections", "Connection_Num_Invalid"), ConnectionNo.Text))
            ConnectionNo.Value = _connectionNoOnEnter
            ' Both Value and Text are reset, because the typed text may not yet have reached
            ' Value.
            ConnectionNo.Text = _connectionNoOnEnter.ToString()
            Return
        End If
        connection.ConnectionNo = number
        ConnectionsBindingSource.EndEdit()
        ' Re-sorted only when the number changed. With 1, 2 and 3, changing 1 to 5 gives 2, 3, 5,
        ' and the edited connection is found again at position 2.
        If number <> _connectionNoOnEnter Then
            SortConnections()
            ' ResetBindings makes the grid show the re-sorted order.
            ConnectionsBindingSource.ResetBindings(False)
            ConnectionsBindingSource.Position = ConnectionsBindingSource.IndexOf(connection)
        End If
    End Sub

    Private Sub Timeout_Enter(sender As Object, e As EventArgs) Handles Timeout.Enter
        _timeoutOnEnter = CInt(Timeout.Value)
        Timeout.Select(0, Timeout.Text.Length)
    End Sub

    Private Sub Timeout_TextChanged(sender As Object, e As EventArgs) Handles Timeout.TextChanged
        IsDirty = True
    End Sub

    ''' <summary>A timeout is 0 to 999 seconds; anything else puts back the old one.</summary>
    Private Sub Timeout_Leave(sender As Object, e As EventArgs) Handles Timeout.Leave
        Dim seconds As Integer
        ' The accepted range comes from the box's own Minimum and Maximum.
        If Not Integer.TryParse(Timeout.Text, seconds) OrElse seconds < Timeout.Minimum OrElse seconds > Timeout.Maximum Then
            Timeout.Value = _timeoutOnEnter
            Timeout.Text = _timeoutOnEnter.ToString()
            Return
        End If
        Timeout.Value = seconds
        ' Commits the accepted value through the binding to the current connection.
        ConnectionsBindingSource.EndEdit()
    End Sub

#End Region

#Region "Configuration file"

    Private Sub FileNameButton_Click(sender As Object, e As EventArgs) Handles FileNameButton.Click
        ' Clearing is offered only when a machine-wide path exists.
        ClearAdminSettingToolStripMenuItem.Enabled = IsSetByAdministrator()
        ' The menu opens just below the button.
        ChangeConfigurationFileContextMenuStrip.Show(FileNameButton, New Point(0, FileNameButton.Height))
    End Sub

    Private Function AskForConfigurationFile() As String
        Using dialog As New OpenFileDialog With {.Filter = GetString("Configuration_Files") & " (*.con)|*.con", .CheckFileExists = True}
            ' Starts in the folder of the current configuration file.
            If Not String.IsNullOrEmpty(ConnectionFileNameTextBox.Text) Then dialog.InitialDirectory = Path.GetDirectoryName(ConnectionFileNameTextBox.Text)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            ' The file is checked again, since it may have gone after it was picked.
            If Not File.Exists(dialog.FileName) Then
                XDIFMsgBox.ShowMsg(GetString("Cannot_Find_File"))
                Return Nothing
            End If
            Return dialog.FileName
        End Using
    End Function

    ''' <summary>Points this user at another configuration file and reloads the dialog from it.</summary>
    Private Sub ChangeAsCurrentUserToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChangeAsCurrentUserToolStripMenuItem.Click
        Dim fileName = AskForConfigurationFile()
        ' The file is asked for first. Cancel at the save prompt, or settings that fail validation
        ' there, leave everything unchanged.
        If fileName Is Nothing OrElse Not ConfirmDiscardChanges() Then Return
        Try
            ' The user's setting is stored and handed to ConnectionManager before the dialog
            ' reloads from the chosen file.
            RegistryManager.SetValue("ConfigurationFile", fileName)
            ConnectionManager.SetConnectionFilePath(fileName)
            ' A machine-wide path exists as well, so the user is told the change applies to them
            ' only.
            If IsSetByAdministrator() Then XDIFMsgBox.ShowMsg(GetString("Path_Set_For_Current_User_Only"))
            LoadConfiguration(fileName)
        Catch ex As Exception
            XDIFMsgBox.ShowMsg(GetString("Cannot_Set_Configuration_File_Path"), ex)
        End Try
    End Sub

    ''' <summary>Points every user of the machine at another configuration file (needs an administrator).</summary>
    Private Sub ChangeAsAdminToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChangeAsAdminToolStripMenuItem.Click
        Dim fileName = AskForConfigurationFile()
        If fileName Is Nothing OrElse Not ConfirmDiscardChanges() Then Return
        Try
            ' Writing under HKEY_LOCAL_MACHINE needs administrator rights; without them, one of
            ' the two exceptions below is caught and the user is told.
            Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryManager.KeyPath)
                key.SetValue("ConfigurationFile", fileName)
            End Using
            ' Reloads from the path RegistryManager.ConfigurationFile now gives, not from the
            ' picked file itself.
            LoadConfiguration(RegistryManager.ConfigurationFile)
        Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Security.SecurityException
            XDIFMsgBox.ShowMsg(GetString("Run_As_Admin_Or_Contact_Admin"))
        End Try
    End Sub

    Private Sub ClearAdminSettingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearAdminSettingToolStripMenuItem.Click
        If MessageBox.Show(Me, GetString("Confirm_Clear_Admin_Setting"), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegistryManager.KeyPath, True)
                ' An absent key is skipped, and False stops DeleteValue from throwing when the
                ' value is already gone.
                key?.DeleteValue("ConfigurationFile", False)
            End Using
            ' Reloads from whatever path now applies.
            LoadConfiguration(RegistryManager.ConfigurationFile)
        Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Security.SecurityException
            XDIFMsgBox.ShowMsg(GetString("Run_As_Admin_Or_Contact_Admin"))
        End Try
    End Sub

#End Region

#Region "Licence"

    ''' <summary>
    ''' Replaces the licence by the one of a licence file the user picks; a file whose licence is
    ''' not valid for this product changes nothing.
    ''' </summary>
    Private Sub LicenseFileNameButton_Click(sender As Object, e As EventArgs) Handles LicenseFileNameButton.Click
        Using dialog As New OpenFileDialog With {.Filter = GetString("License_Files") & " (*.lic;*.con;*.xml)|*.lic;*.con;*.xml|All files (*.*)|*.*", .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim licenses As LicenseInfo() = Nothing
            Try
                ' A file that cannot be read is only traced, then reported as invalid below.
                licenses = ConfigurationManager.GetConfigurationFile(dialog.FileName, True)?.RootInfo.Licenses
            Catch ex As Exception
                Trace.WriteLine($"Unable to read the licence file {dialog.FileName}: {ex.Message}", "Error")
            End Try
            Dim license = licenses?.FirstOrDefault()
            ' Only the first licence is checked, but all of the file's licences are taken.
            If license Is Nothing OrElse Not LicenseHelper.HasValidName(license) OrElse Not LicenseHelper.HasValidCustomer(license) Then
                XDIFMsgBox.ShowMsg(GetString("Invalid_License_File"))
                Return
            End If
            ' Replaces every licence the configuration had.
            _licenses.Clear()
            _licenses.AddRange(licenses)
            LoadLicense()
            IsDirty = True
        End Using
    End Sub

#End Region

#Region "File paths"

    Private Sub AddFileButton_Click(sender As Object, e As EventArgs) Handles AddFileButton.Click
        ' The menu offers either an archive file or a folder.
        AddContextMenuStrip.Show(AddFileButton, New Point(0, AddFileButton.Height))
    End Sub

    Private Sub AddFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddFileToolStripMenuItem.Click
        ' Only zip archives can be added as files; folders are added through
        ' FolderToolStripMenuItem.
        Using dialog As New OpenFileDialog With {.CheckFileExists = True, .Filter = "Configuration archives (*.zip)|*.zip"}
            If dialog.ShowDialog(Me) = DialogResult.OK Then AddFilePath(dialog.FileName, FilePathType.ZIP)
        End Using
    End Sub

    Private Sub FolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FolderToolStripMenuItem.Click
        Using dialog As New FolderBrowserDialog
            If dialog.ShowDialog(Me) = DialogResult.OK Then AddFilePath(dialog.SelectedPath, FilePathType.Folder)
        End Using
    End Sub

    Private Sub AddFilePath(fullPath As String, type As FilePathType)
        ' New paths start enabled.
        Dim info As New FilePathInfo With {.FilePath = fullPath, .Type = type, .IsEnabled = True}
        ' Adding through the binding source puts the path in _filePaths and shows its row.
        FilePathBindingSource.Add(info)
        FilePathBindingSource.Position = FilePathBindingSource.IndexOf(info)
        IsDirty = True
    End Sub

    Private Sub Remove_Click(sender As Object, e As EventArgs) Handles Remove.Click
        If FilePathBindingSource.Current Is Nothing Then
            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Remove"))
            Return
        End If
        ' RemoveCurrent takes the row out of _filePaths through the binding.
        FilePathBindingSource.RemoveCurrent()
        IsDirty = True
    End Sub

    Private Sub FilePathBindingSource_CurrentChanged(sender As Object, e As EventArgs) Handles FilePathBindingSource.CurrentChanged
        UpdateFilePathButtons()
    End Sub

    Private Sub UpdateFilePathButtons()
        Dim hasCurrent = FilePathBindingSource.Current IsNot Nothing
        Remove.Enabled = hasCurrent
        ModifyButton.Enabled = hasCurrent
        ' Up needs a row above and Down a row below. With three paths and the third current,
        ' Position is 2, so Up is enabled and Down is not.
        MoveUpButton.Enabled = hasCurrent AndAlso FilePathBindingSource.Position > 0
        MoveDownButton.Enabled = hasCurrent AndAlso FilePathBindingSource.Position < FilePathBindingSource.Count - 1
    End Sub

    ''' <summary>The file name and the full path shown for each path (unbound columns).</summary>
    Private Sub FilePathDataGridView_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles FilePathDataGridView.CellFormatting
        ' Header cells and rows beyond the list, such as the new-row line, have no FilePathInfo.
        If e.RowIndex < 0 OrElse e.RowIndex >= _filePaths.Count Then Return
        Dim info = _filePaths(e.RowIndex)
        If FilePathDataGridView.Columns(e.ColumnIndex) Is NameColumn Then
            ' Trailing separators are trimmed so a folder shows its own name, so "Data\Shared\"
            ' gives "Shared"; a Nothing path gives "".
            e.Value = Path.GetFileName(If(info.FilePath, String.Empty).TrimEnd(Path.DirectorySeparatorChar, "\"c))
        ElseIf FilePathDataGridView.Columns(e.ColumnIndex) Is FilePathColumn Then
            ' FileHelpers.GetAbsolutePath is given the configuration file's folder to resolve the
            ' path against.
            e.Value = FileHelpers.GetAbsolutePath(info.FilePath, Path.GetDirectoryName(ConnectionFileNameTextBox.Text))
        End If
    End Sub

#End Region

#Region "Password, OK and Close"

    Private Sub PasswordProtectCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles PasswordProtectCheckbox.CheckedChanged
        PasswordTextBox.Enabled = PasswordProtectCheckbox.Checked
        ConfirmTextBox.Enabled = PasswordProtectCheckbox.Checked
        ' Unchecking empties both password boxes.
        If Not PasswordProtectCheckbox.Checked Then
            PasswordTextBox.Text = String.Empty
            ConfirmTextBox.Text = String.Empty
        End If
        IsDirty = True
    End Sub

    ''' <summary>
    ''' The password and its confirmation must match; an email server needs a host name and a port.
    ''' </summary>
    Private Function ValidateSettings() As Boolean
        If PasswordProtectCheckbox.Checked Then
            ' A protected file needs a password that is not empty and equals its confirmation.
            If String.IsNullOrEmpty(PasswordTextBox.Text) Then
                XDIFMsgBox.ShowMsg(GetString("Enter_A_Password"))
                Return False
            ElseIf PasswordTextBox.Text <> ConfirmTextBox.Text Then
                XDIFMsgBox.ShowMsg(GetString("Password_Does_Not_Match_Confirmation"))
                Return False
            End If
        End If
        ' A user name, or a port other than 25, means an email server is meant, so it needs a host
        ' name; port 587 with no host name is refused.
        If Not String.IsNullOrWhiteSpace(SMTPUserNameTextBox.Text) OrElse PortNumericUpDown.Value <> 25 Then
            If String.IsNullOrWhiteSpace(HostNameTextBox.Text) Then
                XDIFMsgBox.ShowMsg(GetString("Provide_Host_Name"))
                Return False
            End If
        End If
        ' A host name needs a port above 0.
        If Not String.IsNullOrWhiteSpace(HostNameTextBox.Text) AndAlso PortNumericUpDown.Value <= 0 Then
            XDIFMsgBox.ShowMsg(GetString("Provide_Valid_Port_Number"))
            Return False
        End If
        ' Duplicate numbers are checked across all connections here too, because
        ' ConnectionNo_Leave checks only the box being left.
        If _connections.GroupBy(Function(c) c.ConnectionNo).Any(Function(g) g.Count() > 1) Then
            XDIFMsgBox.ShowMsg(String.Format(ResourceHelper.GetString("Messages\Connections", "Connection_Num_Invalid"), String.Empty))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the dialog's settings into the configuration file: in its encrypted sections when it
    ''' has a password, else in plain ones.
    ''' </summary>
    Private Sub SaveConfiguration()
        Dim smtp As SMTPSettingsInfo = Nothing
        ' With no host name, no email server is saved, whatever the other boxes hold.
        If Not String.IsNullOrWhiteSpace(HostNameTextBox.Text) Then
            smtp = New SMTPSettingsInfo With {.Server = HostNameTextBox.Text.Trim(), .Port = CInt(PortNumericUpDown.Value), .EnableSsl = EnableSSLCheckBox.Checked}
            ' A user name and password are saved only when the credentials option is chosen.
            If SpecifyCredentialsRadioButton.Checked Then
                smtp.UserName = SMTPUserNameTextBox.Text
                smtp.Password = SMTPPasswordTextBox.Text
            End If
        End If

        ' The features are saved without their descriptions (the feature file has those).
        Dim features = FeatureManager.CloneWithNoDescriptions(_features)
        ' Each section is written in one form only: here the encrypted one is set and the plain
        ' one cleared, and below the reverse.
        If PasswordProtectCheckbox.Checked Then
            Dim password = PasswordTextBox.Text
            ' The password itself is saved as well, so LoadConfiguration can decrypt the sections.
            _root.Password = New PasswordInfo With {.DecryptedPassword = password}
            _root.EncryptedConnections = Encrypt(_connections, password)
            _root.EncryptedLicenses = Encrypt(_licenses, password)
            _root.EncryptedFilePaths = Encrypt(_filePaths, password)
            _root.EncryptedFeatures = Encrypt(features, password)
            ' With no email server, this section is left empty.
            _root.EncryptedSMTPSettings = If(smtp Is Nothing, Nothing, Encrypt({smtp}, password))
            _root.Connections = Nothing
            _root.Licenses = Nothing
            _root.FilePaths = Nothing
            _root.Features = Nothing
            _root.SMTPSettings = Nothing
        Else
            _root.Password = Nothing
            _root.EncryptedConnections = Nothing
            _root.EncryptedLicenses = Nothing
            _root.EncryptedFilePaths = Nothing
            _root.EncryptedFeatures = Nothing
            _root.EncryptedSMTPSettings = Nothing
            _root.Connections = _connections.ToArray()
            _root.Licenses = _licenses.ToArray()
            _root.FilePaths = _filePaths.ToArray()
            _root.Features = features.ToArray()
            _root.SMTPSettings = smtp
        End If

        ' A new file is made only when none was loaded; it goes at the path in the text box and
        ' holds _root.
        If _file Is Nothing Then _file = New ConfigurationFile(ConnectionFileNameTextBox.Text, False) With {.RootInfo = _root}
        _file.Save()
        ' Reached only if Save succeeds; a failed save leaves the dialog marked as changed.
        _isDirty = False
    End Sub

    Private Shared Function Encrypt(Of T As ConfigurationNode)(items As IEnumerable(Of T), password As String) As EncryptedDataCollection(Of T)
        ' The items are copied into a ConfigurationNodeCollection, which SetData stores under the
        ' password.
        Dim collection As New ConfigurationNodeCollection(Of T)()
        collection.AddRange(items)
        Dim result As New EncryptedDataCollection(Of T)()
        result.SetData(collection, password)
        Return result
    End Function

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        ' Every box hands its text to the binding, not only the one with the focus.
        ValidateChildren()
        ' Commits the current rows of both grids before validation reads them.
        ConnectionsBindingSource.EndEdit()
        FilePathBindingSource.EndEdit()
        ' Invalid settings keep the dialog open with nothing saved.
        If Not ValidateSettings() Then Return
        Try
            SaveConfiguration()
            ' The dialog closes only after the save succeeds; a failure is shown and the dialog
            ' stays open.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a test email, with the addresses and text given in AutomationTestEmail, through the
    ''' email server as this dialog sets it (saved or not).
    ''' </summary>
    Private Sub TestAutomationButton_Click(sender As Object, e As EventArgs) Handles TestAutomationButton.Click
        ' The product name is the default subject; AutomationTestEmail fills in the rest.
        Dim email As New TestEmail With {.Subject = AppSettingshelpers.ProductName}
        Using dialog As New AutomationTestEmail(email)
            ' Cancel sends nothing; the email object keeps what was entered after the dialog is
            ' disposed.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        Try
            ' Uses the boxes' current values, so a server can be tested before it is saved.
            Using client As New Net.Mail.SmtpClient(HostNameTextBox.Text.Trim(), CInt(PortNumericUpDown.Value)) With {.EnableSsl = EnableSSLCheckBox.Checked}
                If SpecifyCredentialsRadioButton.Checked Then client.Credentials = New Net.NetworkCredential(SMTPUserNameTextBox.Text, SMTPPasswordTextBox.Text)
                ' Semicolons become commas because this Send overload takes its recipients as a
                ' comma-separated list.
                client.Send(email.From, email.To.Replace(";"c, ","c), email.Subject, email.Body)
            End Using
            MessageBox.Show(Me, GetString("Test_Email_Sent"), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        ' Closes only when there were no changes, or when the user chose Yes and the save
        ' succeeded, or chose No.
        If ConfirmDiscardChanges() Then
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub

    ''' <summary>
    ''' With unsaved changes, asks whether to save them: Yes saves, No drops them, Cancel stays.
    ''' </summary>
    Private Function ConfirmDiscardChanges() As Boolean
        If Not _isDirty Then Return True
        Select Case MessageBox.Show(Me, GetString("Do_You_Want_To_Save_Changes"), Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            Case DialogResult.Yes
                ' Commits and validates as OK does; invalid settings return False and the caller
                ' stays where it was.
                ValidateChildren()
                ConnectionsBindingSource.EndEdit()
                If Not ValidateSettings() Then Return False
                SaveConfiguration()
                Return True
            Case DialogResult.No
                ' No only clears the flag; the working copies keep the edits until the next load.
                _isDirty = False
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region

End Class
End Namespace
