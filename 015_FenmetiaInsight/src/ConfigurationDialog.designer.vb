Namespace Fenmetia.Insight
Partial Class ConfigurationDialog
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfigurationDialog))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.ConnectionsTabPage = New System.Windows.Forms.TabPage()
        Me.OptionsTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Timeout = New System.Windows.Forms.NumericUpDown()
        Me.ConnectionsBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.MaxRecords = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CopyButton = New System.Windows.Forms.Button()
        Me.ManagedByAdminLabel = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.ConnectionNo = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Desc = New System.Windows.Forms.TextBox()
        Me.AttributesTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.DataProvider = New System.Windows.Forms.ComboBox()
        Me.ConnectionPassword = New System.Windows.Forms.TextBox()
        Me.UserName = New System.Windows.Forms.TextBox()
        Me.Server = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.AuthenticationTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.AuthenticationTypeBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Database = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.UserNameTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.UserNameLabel = New System.Windows.Forms.Label()
        Me.UserNamelPictureBox = New System.Windows.Forms.PictureBox()
        Me.PasswordTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.ConnectionPasswordLabel = New System.Windows.Forms.Label()
        Me.PasswordPictureBox = New System.Windows.Forms.PictureBox()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.AdvancedButton = New System.Windows.Forms.Button()
        Me.TestButton = New System.Windows.Forms.Button()
        Me.NewButton = New System.Windows.Forms.Button()
        Me.ConnectionsDataGridView = New System.Windows.Forms.DataGridView()
        Me.ConnNo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Description = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FileNameButton = New System.Windows.Forms.Button()
        Me.ConnectionFileNameTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LicenseMaintenanceTabPage = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.OnlineTermsLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.PrivacyStatementLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.LicenseFileNameButton = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.ExpiryDate = New System.Windows.Forms.Label()
        Me.CustomerName = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.UserCount = New System.Windows.Forms.Label()
        Me.FilePathsTabPage = New System.Windows.Forms.TabPage()
        Me.ModifyButton = New System.Windows.Forms.Button()
        Me.MoveDownButton = New System.Windows.Forms.Button()
        Me.MoveUpButton = New System.Windows.Forms.Button()
        Me.Remove = New System.Windows.Forms.Button()
        Me.AddFileButton = New System.Windows.Forms.Button()
        Me.FilePathDataGridView = New System.Windows.Forms.DataGridView()
        Me.NameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FilePathColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FullFilePath = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IsEnabledColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.FilePathBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.FeaturesTabPage = New System.Windows.Forms.TabPage()
        Me.FeaturesLabel = New System.Windows.Forms.Label()
        Me.FeaturesFlowLayoutPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.EmailSettingsTabPage = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.TestAutomationButton = New System.Windows.Forms.Button()
        Me.SMTPServerSettingsGroupBox = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.HostNameTextBox = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.PortNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.CredentialsGroupBox = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.EnableSSLCheckBox = New System.Windows.Forms.CheckBox()
        Me.CurrentUserRadioButton = New System.Windows.Forms.RadioButton()
        Me.SpecifyCredentialsRadioButton = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.AutoPasswordTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.AutoPasswordPictureBox = New System.Windows.Forms.PictureBox()
        Me.AutoPasswordLabel = New System.Windows.Forms.Label()
        Me.AutoUserNameTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.AutoUserNameLabel = New System.Windows.Forms.Label()
        Me.AutoUserNamePictureBox = New System.Windows.Forms.PictureBox()
        Me.SMTPUserNameTextBox = New System.Windows.Forms.TextBox()
        Me.SMTPPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ChangePasswordTabPage = New System.Windows.Forms.TabPage()
        Me.PasswordProtectCheckbox = New System.Windows.Forms.CheckBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.ConfirmTextBox = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.PasswordTextBox = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.ParametersBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTipLogin = New System.Windows.Forms.ToolTip(Me.components)
        Me.ChangeConfigurationFileContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ChangeAsCurrentUserToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChangeAsAdminToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearAdminSettingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTipAuto = New System.Windows.Forms.ToolTip(Me.components)
        Me.ModifyContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ModifyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertToRelativeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertToAbsolutePathToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AddFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabControl1.SuspendLayout()
        Me.ConnectionsTabPage.SuspendLayout()
        Me.OptionsTableLayoutPanel.SuspendLayout()
        CType(Me.Timeout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ConnectionsBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MaxRecords, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.ConnectionNo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AttributesTableLayoutPanel.SuspendLayout()
        CType(Me.AuthenticationTypeBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UserNameTableLayoutPanel.SuspendLayout()
        CType(Me.UserNamelPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PasswordTableLayoutPanel.SuspendLayout()
        CType(Me.PasswordPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ConnectionsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LicenseMaintenanceTabPage.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.FilePathsTabPage.SuspendLayout()
        CType(Me.FilePathDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FilePathBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FeaturesTabPage.SuspendLayout()
        Me.EmailSettingsTabPage.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.SMTPServerSettingsGroupBox.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.PortNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CredentialsGroupBox.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.AutoPasswordTableLayoutPanel.SuspendLayout()
        CType(Me.AutoPasswordPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AutoUserNameTableLayoutPanel.SuspendLayout()
        CType(Me.AutoUserNamePictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ChangePasswordTabPage.SuspendLayout()
        CType(Me.ParametersBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ChangeConfigurationFileContextMenuStrip.SuspendLayout()
        Me.ModifyContextMenuStrip.SuspendLayout()
        Me.AddContextMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Controls.Add(Me.ConnectionsTabPage)
        Me.TabControl1.Controls.Add(Me.LicenseMaintenanceTabPage)
        Me.TabControl1.Controls.Add(Me.FilePathsTabPage)
        Me.TabControl1.Controls.Add(Me.FeaturesTabPage)
        Me.TabControl1.Controls.Add(Me.EmailSettingsTabPage)
        Me.TabControl1.Controls.Add(Me.ChangePasswordTabPage)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'ConnectionsTabPage
        '
        Me.ConnectionsTabPage.Controls.Add(Me.OptionsTableLayoutPanel)
        Me.ConnectionsTabPage.Controls.Add(Me.CopyButton)
        Me.ConnectionsTabPage.Controls.Add(Me.ManagedByAdminLabel)
        Me.ConnectionsTabPage.Controls.Add(Me.TableLayoutPanel1)
        Me.ConnectionsTabPage.Controls.Add(Me.AttributesTableLayoutPanel)
        Me.ConnectionsTabPage.Controls.Add(Me.DeleteButton)
        Me.ConnectionsTabPage.Controls.Add(Me.AdvancedButton)
        Me.ConnectionsTabPage.Controls.Add(Me.TestButton)
        Me.ConnectionsTabPage.Controls.Add(Me.NewButton)
        Me.ConnectionsTabPage.Controls.Add(Me.ConnectionsDataGridView)
        Me.ConnectionsTabPage.Controls.Add(Me.FileNameButton)
        Me.ConnectionsTabPage.Controls.Add(Me.ConnectionFileNameTextBox)
        Me.ConnectionsTabPage.Controls.Add(Me.Label1)
        resources.ApplyResources(Me.ConnectionsTabPage, "ConnectionsTabPage")
        Me.ConnectionsTabPage.Name = "ConnectionsTabPage"
        Me.ConnectionsTabPage.UseVisualStyleBackColor = True
        '
        'OptionsTableLayoutPanel
        '
        resources.ApplyResources(Me.OptionsTableLayoutPanel, "OptionsTableLayoutPanel")
        Me.OptionsTableLayoutPanel.Controls.Add(Me.Label6, 0, 0)
        Me.OptionsTableLayoutPanel.Controls.Add(Me.Timeout, 1, 0)
        Me.OptionsTableLayoutPanel.Controls.Add(Me.MaxRecords, 3, 0)
        Me.OptionsTableLayoutPanel.Controls.Add(Me.Label2, 2, 0)
        Me.OptionsTableLayoutPanel.Name = "OptionsTableLayoutPanel"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Timeout
        '
        resources.ApplyResources(Me.Timeout, "Timeout")
        Me.Timeout.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.ConnectionsBindingSource, "CommandTimeout", True))
        Me.Timeout.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.Timeout.Name = "Timeout"
        '
        'ConnectionsBindingSource
        '
        Me.ConnectionsBindingSource.DataSource = GetType(Fenmetia.Insight.Configuration.NamedConfigurationNodeCollection(Of Fenmetia.Insight.Configuration.ConnectionInfo))
        Me.ConnectionsBindingSource.Sort = ""
        '
        'MaxRecords
        '
        resources.ApplyResources(Me.MaxRecords, "MaxRecords")
        Me.MaxRecords.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.ConnectionsBindingSource, "MaxRecords", True))
        Me.MaxRecords.Maximum = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.MaxRecords.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.MaxRecords.Name = "MaxRecords"
        Me.MaxRecords.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'CopyButton
        '
        resources.ApplyResources(Me.CopyButton, "CopyButton")
        Me.CopyButton.Name = "CopyButton"
        Me.CopyButton.UseVisualStyleBackColor = True
        '
        'ManagedByAdminLabel
        '
        resources.ApplyResources(Me.ManagedByAdminLabel, "ManagedByAdminLabel")
        Me.ManagedByAdminLabel.BackColor = System.Drawing.SystemColors.Info
        Me.ManagedByAdminLabel.Name = "ManagedByAdminLabel"
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.Label8, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ConnectionNo, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label7, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Desc, 1, 1)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'ConnectionNo
        '
        resources.ApplyResources(Me.ConnectionNo, "ConnectionNo")
        Me.ConnectionNo.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.ConnectionsBindingSource, "ConnectionNo", True))
        Me.ConnectionNo.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.ConnectionNo.Name = "ConnectionNo"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'Desc
        '
        resources.ApplyResources(Me.Desc, "Desc")
        Me.Desc.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConnectionsBindingSource, "Description", True))
        Me.Desc.Name = "Desc"
        '
        'AttributesTableLayoutPanel
        '
        resources.ApplyResources(Me.AttributesTableLayoutPanel, "AttributesTableLayoutPanel")
        Me.AttributesTableLayoutPanel.Controls.Add(Me.Label3, 0, 0)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.DataProvider, 1, 0)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.ConnectionPassword, 1, 5)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.UserName, 1, 4)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.Server, 1, 1)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.Label4, 0, 1)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.AuthenticationTypeComboBox, 1, 3)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.Label14, 0, 3)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.Database, 1, 2)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.Label5, 0, 2)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.UserNameTableLayoutPanel, 0, 4)
        Me.AttributesTableLayoutPanel.Controls.Add(Me.PasswordTableLayoutPanel, 0, 5)
        Me.AttributesTableLayoutPanel.Name = "AttributesTableLayoutPanel"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'DataProvider
        '
        resources.ApplyResources(Me.DataProvider, "DataProvider")
        Me.DataProvider.DataBindings.Add(New System.Windows.Forms.Binding("SelectedValue", Me.ConnectionsBindingSource, "DataProviderName", True))
        Me.DataProvider.DisplayMember = "Name"
        Me.DataProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DataProvider.FormattingEnabled = True
        Me.DataProvider.Name = "DataProvider"
        Me.DataProvider.ValueMember = "Name"
        '
        'ConnectionPassword
        '
        resources.ApplyResources(Me.ConnectionPassword, "ConnectionPassword")
        Me.ConnectionPassword.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConnectionsBindingSource, "DecryptedPassword", True))
        Me.ConnectionPassword.Name = "ConnectionPassword"
        '
        'UserName
        '
        resources.ApplyResources(Me.UserName, "UserName")
        Me.UserName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConnectionsBindingSource, "UserName", True))
        Me.UserName.Name = "UserName"
        '
        'Server
        '
        resources.ApplyResources(Me.Server, "Server")
        Me.Server.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConnectionsBindingSource, "Server", True))
        Me.Server.Name = "Server"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'AuthenticationTypeComboBox
        '
        resources.ApplyResources(Me.AuthenticationTypeComboBox, "AuthenticationTypeComboBox")
        Me.AuthenticationTypeComboBox.DataBindings.Add(New System.Windows.Forms.Binding("SelectedValue", Me.ConnectionsBindingSource, "AuthenticationType", True))
        Me.AuthenticationTypeComboBox.DataSource = Me.AuthenticationTypeBindingSource
        Me.AuthenticationTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AuthenticationTypeComboBox.FormattingEnabled = True
        Me.AuthenticationTypeComboBox.Name = "AuthenticationTypeComboBox"
        '
        'Label14
        '
        resources.ApplyResources(Me.Label14, "Label14")
        Me.Label14.Name = "Label14"
        '
        'Database
        '
        resources.ApplyResources(Me.Database, "Database")
        Me.Database.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConnectionsBindingSource, "Database", True))
        Me.Database.Name = "Database"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'UserNameTableLayoutPanel
        '
        resources.ApplyResources(Me.UserNameTableLayoutPanel, "UserNameTableLayoutPanel")
        Me.UserNameTableLayoutPanel.Controls.Add(Me.UserNameLabel, 0, 0)
        Me.UserNameTableLayoutPanel.Controls.Add(Me.UserNamelPictureBox, 1, 0)
        Me.UserNameTableLayoutPanel.Name = "UserNameTableLayoutPanel"
        '
        'UserNameLabel
        '
        resources.ApplyResources(Me.UserNameLabel, "UserNameLabel")
        Me.UserNameLabel.Name = "UserNameLabel"
        Me.ToolTipLogin.SetToolTip(Me.UserNameLabel, resources.GetString("UserNameLabel.ToolTip"))
        '
        'UserNamelPictureBox
        '
        resources.ApplyResources(Me.UserNamelPictureBox, "UserNamelPictureBox")
        Me.UserNamelPictureBox.Image = My.Resources.Resources.info_small
        Me.UserNamelPictureBox.Name = "UserNamelPictureBox"
        Me.UserNamelPictureBox.TabStop = False
        '
        'PasswordTableLayoutPanel
        '
        resources.ApplyResources(Me.PasswordTableLayoutPanel, "PasswordTableLayoutPanel")
        Me.PasswordTableLayoutPanel.Controls.Add(Me.ConnectionPasswordLabel, 0, 0)
        Me.PasswordTableLayoutPanel.Controls.Add(Me.PasswordPictureBox, 1, 0)
        Me.PasswordTableLayoutPanel.Name = "PasswordTableLayoutPanel"
        '
        'ConnectionPasswordLabel
        '
        resources.ApplyResources(Me.ConnectionPasswordLabel, "ConnectionPasswordLabel")
        Me.ConnectionPasswordLabel.Name = "ConnectionPasswordLabel"
        '
        'PasswordPictureBox
        '
        resources.ApplyResources(Me.PasswordPictureBox, "PasswordPictureBox")
        Me.PasswordPictureBox.Image = My.Resources.Resources.info_small
        Me.PasswordPictureBox.Name = "PasswordPictureBox"
        Me.PasswordPictureBox.TabStop = False
        '
        'DeleteButton
        '
        resources.ApplyResources(Me.DeleteButton, "DeleteButton")
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'AdvancedButton
        '
        resources.ApplyResources(Me.AdvancedButton, "AdvancedButton")
        Me.AdvancedButton.Name = "AdvancedButton"
        Me.AdvancedButton.UseVisualStyleBackColor = True
        '
        'TestButton
        '
        resources.ApplyResources(Me.TestButton, "TestButton")
        Me.TestButton.Name = "TestButton"
        Me.TestButton.UseVisualStyleBackColor = True
        '
        'NewButton
        '
        resources.ApplyResources(Me.NewButton, "NewButton")
        Me.NewButton.Name = "NewButton"
        Me.NewButton.UseVisualStyleBackColor = True
        '
        'ConnectionsDataGridView
        '
        Me.ConnectionsDataGridView.AllowUserToAddRows = False
        Me.ConnectionsDataGridView.AllowUserToDeleteRows = False
        Me.ConnectionsDataGridView.AllowUserToResizeColumns = False
        Me.ConnectionsDataGridView.AllowUserToResizeRows = False
        resources.ApplyResources(Me.ConnectionsDataGridView, "ConnectionsDataGridView")
        Me.ConnectionsDataGridView.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
        Me.ConnectionsDataGridView.BackgroundColor = System.Drawing.SystemColors.Window
        Me.ConnectionsDataGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.ConnectionsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ConnectionsDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ConnNo, Me.Description})
        Me.ConnectionsDataGridView.MultiSelect = False
        Me.ConnectionsDataGridView.Name = "ConnectionsDataGridView"
        Me.ConnectionsDataGridView.ReadOnly = True
        Me.ConnectionsDataGridView.RowHeadersVisible = False
        Me.ConnectionsDataGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.ConnectionsDataGridView.RowTemplate.Height = 24
        Me.ConnectionsDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ConnNo
        '
        Me.ConnNo.DataPropertyName = "ConnectionNo"
        Me.ConnNo.Frozen = True
        resources.ApplyResources(Me.ConnNo, "ConnNo")
        Me.ConnNo.Name = "ConnNo"
        Me.ConnNo.ReadOnly = True
        Me.ConnNo.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'Description
        '
        Me.Description.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Description.DataPropertyName = "Description"
        resources.ApplyResources(Me.Description, "Description")
        Me.Description.Name = "Description"
        Me.Description.ReadOnly = True
        '
        'FileNameButton
        '
        resources.ApplyResources(Me.FileNameButton, "FileNameButton")
        Me.FileNameButton.Image = My.Resources.Resources.DownArrow
        Me.FileNameButton.Name = "FileNameButton"
        Me.FileNameButton.UseVisualStyleBackColor = True
        '
        'ConnectionFileNameTextBox
        '
        resources.ApplyResources(Me.ConnectionFileNameTextBox, "ConnectionFileNameTextBox")
        Me.ConnectionFileNameTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.ConnectionFileNameTextBox.Name = "ConnectionFileNameTextBox"
        Me.ConnectionFileNameTextBox.ReadOnly = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'LicenseMaintenanceTabPage
        '
        Me.LicenseMaintenanceTabPage.Controls.Add(Me.GroupBox1)
        Me.LicenseMaintenanceTabPage.Controls.Add(Me.GroupBox2)
        resources.ApplyResources(Me.LicenseMaintenanceTabPage, "LicenseMaintenanceTabPage")
        Me.LicenseMaintenanceTabPage.Name = "LicenseMaintenanceTabPage"
        Me.LicenseMaintenanceTabPage.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.OnlineTermsLinkLabel)
        Me.GroupBox1.Controls.Add(Me.PrivacyStatementLinkLabel)
        Me.GroupBox1.Controls.Add(Me.LicenseFileNameButton)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'OnlineTermsLinkLabel
        '
        resources.ApplyResources(Me.OnlineTermsLinkLabel, "OnlineTermsLinkLabel")
        Me.OnlineTermsLinkLabel.Name = "OnlineTermsLinkLabel"
        '
        'PrivacyStatementLinkLabel
        '
        resources.ApplyResources(Me.PrivacyStatementLinkLabel, "PrivacyStatementLinkLabel")
        Me.PrivacyStatementLinkLabel.Name = "PrivacyStatementLinkLabel"
        '
        'LicenseFileNameButton
        '
        resources.ApplyResources(Me.LicenseFileNameButton, "LicenseFileNameButton")
        Me.LicenseFileNameButton.Name = "LicenseFileNameButton"
        Me.LicenseFileNameButton.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.ExpiryDate)
        Me.GroupBox2.Controls.Add(Me.CustomerName)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.UserCount)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'ExpiryDate
        '
        resources.ApplyResources(Me.ExpiryDate, "ExpiryDate")
        Me.ExpiryDate.Name = "ExpiryDate"
        '
        'CustomerName
        '
        resources.ApplyResources(Me.CustomerName, "CustomerName")
        Me.CustomerName.AutoEllipsis = True
        Me.CustomerName.Name = "CustomerName"
        '
        'Label11
        '
        resources.ApplyResources(Me.Label11, "Label11")
        Me.Label11.Name = "Label11"
        '
        'Label12
        '
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.Name = "Label12"
        '
        'UserCount
        '
        resources.ApplyResources(Me.UserCount, "UserCount")
        Me.UserCount.Name = "UserCount"
        '
        'FilePathsTabPage
        '
        Me.FilePathsTabPage.Controls.Add(Me.ModifyButton)
        Me.FilePathsTabPage.Controls.Add(Me.MoveDownButton)
        Me.FilePathsTabPage.Controls.Add(Me.MoveUpButton)
        Me.FilePathsTabPage.Controls.Add(Me.Remove)
        Me.FilePathsTabPage.Controls.Add(Me.AddFileButton)
        Me.FilePathsTabPage.Controls.Add(Me.FilePathDataGridView)
        resources.ApplyResources(Me.FilePathsTabPage, "FilePathsTabPage")
        Me.FilePathsTabPage.Name = "FilePathsTabPage"
        Me.FilePathsTabPage.UseVisualStyleBackColor = True
        '
        'ModifyButton
        '
        resources.ApplyResources(Me.ModifyButton, "ModifyButton")
        Me.ModifyButton.Image = My.Resources.Resources.DownArrow
        Me.ModifyButton.Name = "ModifyButton"
        Me.ModifyButton.UseVisualStyleBackColor = True
        '
        'MoveDownButton
        '
        resources.ApplyResources(Me.MoveDownButton, "MoveDownButton")
        Me.MoveDownButton.Name = "MoveDownButton"
        Me.MoveDownButton.UseVisualStyleBackColor = True
        '
        'MoveUpButton
        '
        resources.ApplyResources(Me.MoveUpButton, "MoveUpButton")
        Me.MoveUpButton.Name = "MoveUpButton"
        Me.MoveUpButton.UseVisualStyleBackColor = True
        '
        'Remove
        '
        resources.ApplyResources(Me.Remove, "Remove")
        Me.Remove.Name = "Remove"
        Me.Remove.UseVisualStyleBackColor = True
        '
        'AddFileButton
        '
        resources.ApplyResources(Me.AddFileButton, "AddFileButton")
        Me.AddFileButton.Image = My.Resources.Resources.DownArrow
        Me.AddFileButton.Name = "AddFileButton"
        Me.AddFileButton.UseVisualStyleBackColor = True
        '
        'FilePathDataGridView
        '
        Me.FilePathDataGridView.AllowUserToAddRows = False
        Me.FilePathDataGridView.AllowUserToResizeColumns = False
        Me.FilePathDataGridView.AllowUserToResizeRows = False
        resources.ApplyResources(Me.FilePathDataGridView, "FilePathDataGridView")
        Me.FilePathDataGridView.AutoGenerateColumns = False
        Me.FilePathDataGridView.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
        Me.FilePathDataGridView.BackgroundColor = System.Drawing.SystemColors.Window
        Me.FilePathDataGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.FilePathDataGridView.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.FilePathDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.FilePathDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.NameColumn, Me.FilePathColumn, Me.FullFilePath, Me.IsEnabledColumn})
        Me.FilePathDataGridView.DataSource = Me.FilePathBindingSource
        Me.FilePathDataGridView.MultiSelect = False
        Me.FilePathDataGridView.Name = "FilePathDataGridView"
        Me.FilePathDataGridView.RowHeadersVisible = False
        Me.FilePathDataGridView.RowTemplate.Height = 24
        Me.FilePathDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'NameColumn
        '
        Me.NameColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.NameColumn.FillWeight = 33.0!
        resources.ApplyResources(Me.NameColumn, "NameColumn")
        Me.NameColumn.Name = "NameColumn"
        Me.NameColumn.ReadOnly = True
        '
        'FilePathColumn
        '
        Me.FilePathColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.FilePathColumn.FillWeight = 66.0!
        resources.ApplyResources(Me.FilePathColumn, "FilePathColumn")
        Me.FilePathColumn.Name = "FilePathColumn"
        Me.FilePathColumn.ReadOnly = True
        '
        'FullFilePath
        '
        Me.FullFilePath.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.FullFilePath.DataPropertyName = "FilePath"
        resources.ApplyResources(Me.FullFilePath, "FullFilePath")
        Me.FullFilePath.Name = "FullFilePath"
        '
        'IsEnabledColumn
        '
        Me.IsEnabledColumn.DataPropertyName = "IsEnabled"
        resources.ApplyResources(Me.IsEnabledColumn, "IsEnabledColumn")
        Me.IsEnabledColumn.Name = "IsEnabledColumn"
        '
        'FilePathBindingSource
        '
        Me.FilePathBindingSource.Sort = ""
        '
        'FeaturesTabPage
        '
        Me.FeaturesTabPage.Controls.Add(Me.FeaturesLabel)
        Me.FeaturesTabPage.Controls.Add(Me.FeaturesFlowLayoutPanel)
        resources.ApplyResources(Me.FeaturesTabPage, "FeaturesTabPage")
        Me.FeaturesTabPage.Name = "FeaturesTabPage"
        Me.FeaturesTabPage.UseVisualStyleBackColor = True
        '
        'FeaturesLabel
        '
        resources.ApplyResources(Me.FeaturesLabel, "FeaturesLabel")
        Me.FeaturesLabel.Name = "FeaturesLabel"
        '
        'FeaturesFlowLayoutPanel
        '
        resources.ApplyResources(Me.FeaturesFlowLayoutPanel, "FeaturesFlowLayoutPanel")
        Me.FeaturesFlowLayoutPanel.Name = "FeaturesFlowLayoutPanel"
        '
        'EmailSettingsTabPage
        '
        Me.EmailSettingsTabPage.Controls.Add(Me.TableLayoutPanel3)
        Me.EmailSettingsTabPage.Controls.Add(Me.Label19)
        resources.ApplyResources(Me.EmailSettingsTabPage, "EmailSettingsTabPage")
        Me.EmailSettingsTabPage.Name = "EmailSettingsTabPage"
        Me.EmailSettingsTabPage.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel3
        '
        resources.ApplyResources(Me.TableLayoutPanel3, "TableLayoutPanel3")
        Me.TableLayoutPanel3.Controls.Add(Me.TableLayoutPanel4, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.CredentialsGroupBox, 1, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        '
        'TableLayoutPanel4
        '
        resources.ApplyResources(Me.TableLayoutPanel4, "TableLayoutPanel4")
        Me.TableLayoutPanel4.Controls.Add(Me.TestAutomationButton, 0, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.SMTPServerSettingsGroupBox, 0, 0)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        '
        'TestAutomationButton
        '
        resources.ApplyResources(Me.TestAutomationButton, "TestAutomationButton")
        Me.TestAutomationButton.Name = "TestAutomationButton"
        Me.TestAutomationButton.UseVisualStyleBackColor = True
        '
        'SMTPServerSettingsGroupBox
        '
        resources.ApplyResources(Me.SMTPServerSettingsGroupBox, "SMTPServerSettingsGroupBox")
        Me.SMTPServerSettingsGroupBox.Controls.Add(Me.FlowLayoutPanel1)
        Me.SMTPServerSettingsGroupBox.Name = "SMTPServerSettingsGroupBox"
        Me.SMTPServerSettingsGroupBox.TabStop = False
        '
        'FlowLayoutPanel1
        '
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Controls.Add(Me.Label17)
        Me.FlowLayoutPanel1.Controls.Add(Me.HostNameTextBox)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label18)
        Me.FlowLayoutPanel1.Controls.Add(Me.PortNumericUpDown)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'Label17
        '
        resources.ApplyResources(Me.Label17, "Label17")
        Me.Label17.Name = "Label17"
        '
        'HostNameTextBox
        '
        resources.ApplyResources(Me.HostNameTextBox, "HostNameTextBox")
        Me.HostNameTextBox.Name = "HostNameTextBox"
        '
        'Label18
        '
        resources.ApplyResources(Me.Label18, "Label18")
        Me.Label18.Name = "Label18"
        '
        'PortNumericUpDown
        '
        resources.ApplyResources(Me.PortNumericUpDown, "PortNumericUpDown")
        Me.PortNumericUpDown.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.PortNumericUpDown.Name = "PortNumericUpDown"
        Me.PortNumericUpDown.Value = New Decimal(New Integer() {25, 0, 0, 0})
        '
        'CredentialsGroupBox
        '
        resources.ApplyResources(Me.CredentialsGroupBox, "CredentialsGroupBox")
        Me.CredentialsGroupBox.Controls.Add(Me.FlowLayoutPanel2)
        Me.CredentialsGroupBox.Name = "CredentialsGroupBox"
        Me.CredentialsGroupBox.TabStop = False
        '
        'FlowLayoutPanel2
        '
        resources.ApplyResources(Me.FlowLayoutPanel2, "FlowLayoutPanel2")
        Me.FlowLayoutPanel2.Controls.Add(Me.EnableSSLCheckBox)
        Me.FlowLayoutPanel2.Controls.Add(Me.CurrentUserRadioButton)
        Me.FlowLayoutPanel2.Controls.Add(Me.SpecifyCredentialsRadioButton)
        Me.FlowLayoutPanel2.Controls.Add(Me.TableLayoutPanel2)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        '
        'EnableSSLCheckBox
        '
        resources.ApplyResources(Me.EnableSSLCheckBox, "EnableSSLCheckBox")
        Me.EnableSSLCheckBox.Checked = True
        Me.EnableSSLCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.EnableSSLCheckBox.Name = "EnableSSLCheckBox"
        Me.EnableSSLCheckBox.UseVisualStyleBackColor = True
        '
        'CurrentUserRadioButton
        '
        resources.ApplyResources(Me.CurrentUserRadioButton, "CurrentUserRadioButton")
        Me.CurrentUserRadioButton.Name = "CurrentUserRadioButton"
        Me.CurrentUserRadioButton.TabStop = True
        Me.CurrentUserRadioButton.UseVisualStyleBackColor = True
        '
        'SpecifyCredentialsRadioButton
        '
        resources.ApplyResources(Me.SpecifyCredentialsRadioButton, "SpecifyCredentialsRadioButton")
        Me.SpecifyCredentialsRadioButton.Name = "SpecifyCredentialsRadioButton"
        Me.SpecifyCredentialsRadioButton.TabStop = True
        Me.SpecifyCredentialsRadioButton.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        resources.ApplyResources(Me.TableLayoutPanel2, "TableLayoutPanel2")
        Me.TableLayoutPanel2.Controls.Add(Me.AutoPasswordTableLayoutPanel, 0, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.AutoUserNameTableLayoutPanel, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.SMTPUserNameTextBox, 1, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.SMTPPasswordTextBox, 1, 3)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        '
        'AutoPasswordTableLayoutPanel
        '
        resources.ApplyResources(Me.AutoPasswordTableLayoutPanel, "AutoPasswordTableLayoutPanel")
        Me.AutoPasswordTableLayoutPanel.Controls.Add(Me.AutoPasswordPictureBox, 1, 0)
        Me.AutoPasswordTableLayoutPanel.Controls.Add(Me.AutoPasswordLabel, 0, 0)
        Me.AutoPasswordTableLayoutPanel.Name = "AutoPasswordTableLayoutPanel"
        '
        'AutoPasswordPictureBox
        '
        resources.ApplyResources(Me.AutoPasswordPictureBox, "AutoPasswordPictureBox")
        Me.AutoPasswordPictureBox.Image = My.Resources.Resources.info_small
        Me.AutoPasswordPictureBox.Name = "AutoPasswordPictureBox"
        Me.AutoPasswordPictureBox.TabStop = False
        '
        'AutoPasswordLabel
        '
        resources.ApplyResources(Me.AutoPasswordLabel, "AutoPasswordLabel")
        Me.AutoPasswordLabel.Name = "AutoPasswordLabel"
        '
        'AutoUserNameTableLayoutPanel
        '
        resources.ApplyResources(Me.AutoUserNameTableLayoutPanel, "AutoUserNameTableLayoutPanel")
        Me.AutoUserNameTableLayoutPanel.Controls.Add(Me.AutoUserNameLabel, 0, 0)
        Me.AutoUserNameTableLayoutPanel.Controls.Add(Me.AutoUserNamePictureBox, 1, 0)
        Me.AutoUserNameTableLayoutPanel.Name = "AutoUserNameTableLayoutPanel"
        '
        'AutoUserNameLabel
        '
        resources.ApplyResources(Me.AutoUserNameLabel, "AutoUserNameLabel")
        Me.AutoUserNameLabel.Name = "AutoUserNameLabel"
        '
        'AutoUserNamePictureBox
        '
        resources.ApplyResources(Me.AutoUserNamePictureBox, "AutoUserNamePictureBox")
        Me.AutoUserNamePictureBox.Image = My.Resources.Resources.info_small
        Me.AutoUserNamePictureBox.Name = "AutoUserNamePictureBox"
        Me.AutoUserNamePictureBox.TabStop = False
        '
        'SMTPUserNameTextBox
        '
        resources.ApplyResources(Me.SMTPUserNameTextBox, "SMTPUserNameTextBox")
        Me.SMTPUserNameTextBox.Name = "SMTPUserNameTextBox"
        '
        'SMTPPasswordTextBox
        '
        resources.ApplyResources(Me.SMTPPasswordTextBox, "SMTPPasswordTextBox")
        Me.SMTPPasswordTextBox.Name = "SMTPPasswordTextBox"
        '
        'Label19
        '
        resources.ApplyResources(Me.Label19, "Label19")
        Me.Label19.Name = "Label19"
        '
        'ChangePasswordTabPage
        '
        Me.ChangePasswordTabPage.Controls.Add(Me.PasswordProtectCheckbox)
        Me.ChangePasswordTabPage.Controls.Add(Me.Label16)
        Me.ChangePasswordTabPage.Controls.Add(Me.ConfirmTextBox)
        Me.ChangePasswordTabPage.Controls.Add(Me.Label15)
        Me.ChangePasswordTabPage.Controls.Add(Me.PasswordTextBox)
        Me.ChangePasswordTabPage.Controls.Add(Me.Label9)
        resources.ApplyResources(Me.ChangePasswordTabPage, "ChangePasswordTabPage")
        Me.ChangePasswordTabPage.Name = "ChangePasswordTabPage"
        Me.ChangePasswordTabPage.UseVisualStyleBackColor = True
        '
        'PasswordProtectCheckbox
        '
        resources.ApplyResources(Me.PasswordProtectCheckbox, "PasswordProtectCheckbox")
        Me.PasswordProtectCheckbox.Name = "PasswordProtectCheckbox"
        Me.PasswordProtectCheckbox.UseVisualStyleBackColor = True
        '
        'Label16
        '
        resources.ApplyResources(Me.Label16, "Label16")
        Me.Label16.Name = "Label16"
        '
        'ConfirmTextBox
        '
        resources.ApplyResources(Me.ConfirmTextBox, "ConfirmTextBox")
        Me.ConfirmTextBox.Name = "ConfirmTextBox"
        '
        'Label15
        '
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.Name = "Label15"
        '
        'PasswordTextBox
        '
        resources.ApplyResources(Me.PasswordTextBox, "PasswordTextBox")
        Me.PasswordTextBox.Name = "PasswordTextBox"
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'ParametersBindingSource
        '
        Me.ParametersBindingSource.AllowNew = False
        '
        'CloseButton
        '
        resources.ApplyResources(Me.CloseButton, "CloseButton")
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        resources.ApplyResources(Me.OKButton, "OKButton")
        Me.OKButton.Name = "OKButton"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.CheckFileExists = False
        '
        'ChangeConfigurationFileContextMenuStrip
        '
        Me.ChangeConfigurationFileContextMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ChangeConfigurationFileContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ChangeAsCurrentUserToolStripMenuItem, Me.ChangeAsAdminToolStripMenuItem, Me.ClearAdminSettingToolStripMenuItem})
        Me.ChangeConfigurationFileContextMenuStrip.Name = "ChangeConfigurationFileContextMenuStrip"
        resources.ApplyResources(Me.ChangeConfigurationFileContextMenuStrip, "ChangeConfigurationFileContextMenuStrip")
        '
        'ChangeAsCurrentUserToolStripMenuItem
        '
        Me.ChangeAsCurrentUserToolStripMenuItem.Name = "ChangeAsCurrentUserToolStripMenuItem"
        resources.ApplyResources(Me.ChangeAsCurrentUserToolStripMenuItem, "ChangeAsCurrentUserToolStripMenuItem")
        '
        'ChangeAsAdminToolStripMenuItem
        '
        resources.ApplyResources(Me.ChangeAsAdminToolStripMenuItem, "ChangeAsAdminToolStripMenuItem")
        Me.ChangeAsAdminToolStripMenuItem.Image = My.Resources.Resources.shield
        Me.ChangeAsAdminToolStripMenuItem.Name = "ChangeAsAdminToolStripMenuItem"
        '
        'ClearAdminSettingToolStripMenuItem
        '
        resources.ApplyResources(Me.ClearAdminSettingToolStripMenuItem, "ClearAdminSettingToolStripMenuItem")
        Me.ClearAdminSettingToolStripMenuItem.Image = My.Resources.Resources.shield
        Me.ClearAdminSettingToolStripMenuItem.Name = "ClearAdminSettingToolStripMenuItem"
        '
        'ModifyContextMenuStrip
        '
        Me.ModifyContextMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ModifyContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ModifyToolStripMenuItem, Me.ConvertToRelativeToolStripMenuItem, Me.ConvertToAbsolutePathToolStripMenuItem})
        Me.ModifyContextMenuStrip.Name = "ModifyContextMenuStrip"
        resources.ApplyResources(Me.ModifyContextMenuStrip, "ModifyContextMenuStrip")
        '
        'ModifyToolStripMenuItem
        '
        Me.ModifyToolStripMenuItem.Name = "ModifyToolStripMenuItem"
        resources.ApplyResources(Me.ModifyToolStripMenuItem, "ModifyToolStripMenuItem")
        '
        'ConvertToRelativeToolStripMenuItem
        '
        Me.ConvertToRelativeToolStripMenuItem.Name = "ConvertToRelativeToolStripMenuItem"
        resources.ApplyResources(Me.ConvertToRelativeToolStripMenuItem, "ConvertToRelativeToolStripMenuItem")
        '
        'ConvertToAbsolutePathToolStripMenuItem
        '
        Me.ConvertToAbsolutePathToolStripMenuItem.Name = "ConvertToAbsolutePathToolStripMenuItem"
        resources.ApplyResources(Me.ConvertToAbsolutePathToolStripMenuItem, "ConvertToAbsolutePathToolStripMenuItem")
        '
        'AddContextMenuStrip
        '
        Me.AddContextMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.AddContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddFileToolStripMenuItem, Me.FolderToolStripMenuItem})
        Me.AddContextMenuStrip.Name = "AddContextMenuStrip"
        resources.ApplyResources(Me.AddContextMenuStrip, "AddContextMenuStrip")
        '
        'AddFileToolStripMenuItem
        '
        Me.AddFileToolStripMenuItem.Name = "AddFileToolStripMenuItem"
        resources.ApplyResources(Me.AddFileToolStripMenuItem, "AddFileToolStripMenuItem")
        '
        'FolderToolStripMenuItem
        '
        Me.FolderToolStripMenuItem.Name = "FolderToolStripMenuItem"
        resources.ApplyResources(Me.FolderToolStripMenuItem, "FolderToolStripMenuItem")
        '
        'ConfigurationDialog
        '
        Me.AcceptButton = Me.OKButton
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.OKButton)
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.Name = "ConfigurationDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.TabControl1.ResumeLayout(False)
        Me.ConnectionsTabPage.ResumeLayout(False)
        Me.ConnectionsTabPage.PerformLayout()
        Me.OptionsTableLayoutPanel.ResumeLayout(False)
        Me.OptionsTableLayoutPanel.PerformLayout()
        CType(Me.Timeout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ConnectionsBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MaxRecords, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.ConnectionNo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AttributesTableLayoutPanel.ResumeLayout(False)
        Me.AttributesTableLayoutPanel.PerformLayout()
        CType(Me.AuthenticationTypeBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UserNameTableLayoutPanel.ResumeLayout(False)
        Me.UserNameTableLayoutPanel.PerformLayout()
        CType(Me.UserNamelPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PasswordTableLayoutPanel.ResumeLayout(False)
        Me.PasswordTableLayoutPanel.PerformLayout()
        CType(Me.PasswordPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ConnectionsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LicenseMaintenanceTabPage.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.FilePathsTabPage.ResumeLayout(False)
        CType(Me.FilePathDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FilePathBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FeaturesTabPage.ResumeLayout(False)
        Me.EmailSettingsTabPage.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        Me.SMTPServerSettingsGroupBox.ResumeLayout(False)
        Me.SMTPServerSettingsGroupBox.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        CType(Me.PortNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CredentialsGroupBox.ResumeLayout(False)
        Me.CredentialsGroupBox.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.AutoPasswordTableLayoutPanel.ResumeLayout(False)
        Me.AutoPasswordTableLayoutPanel.PerformLayout()
        CType(Me.AutoPasswordPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AutoUserNameTableLayoutPanel.ResumeLayout(False)
        Me.AutoUserNameTableLayoutPanel.PerformLayout()
        CType(Me.AutoUserNamePictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ChangePasswordTabPage.ResumeLayout(False)
        Me.ChangePasswordTabPage.PerformLayout()
        CType(Me.ParametersBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ChangeConfigurationFileContextMenuStrip.ResumeLayout(False)
        Me.ModifyContextMenuStrip.ResumeLayout(False)
        Me.AddContextMenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
