Namespace Fenmetia.Insight
Partial Class ConfigurationDialog
    Inherits System.Windows.Forms.Form

    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents ConnectionsTabPage As TabPage
    Friend WithEvents Label7 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Desc As TextBox
    Friend WithEvents Database As TextBox
    Friend WithEvents DeleteButton As Button
    Friend WithEvents TestButton As Button
    Friend WithEvents NewButton As Button
    Friend WithEvents ConnectionsDataGridView As DataGridView
    Friend WithEvents Server As TextBox
    Friend WithEvents FileNameButton As Button
    Friend WithEvents ConnectionFileNameTextBox As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents UserName As TextBox
    Friend WithEvents CloseButton As Button
    Friend WithEvents OKButton As Button
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ConnectionsBindingSource As BindingSource
    Friend WithEvents DataProvider As ComboBox
    Friend WithEvents ParametersBindingSource As BindingSource
    Friend WithEvents AttributesTableLayoutPanel As TableLayoutPanel
    Friend WithEvents UserNameLabel As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents ConnectionNo As NumericUpDown
    Friend WithEvents Timeout As NumericUpDown
    Friend WithEvents LicenseMaintenanceTabPage As TabPage
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Label14 As Label
    Friend WithEvents DataProviderDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents ConfigurationDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents LicenseFileNameButton As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label10 As Label
    Friend WithEvents ExpiryDate As Label
    Friend WithEvents CustomerName As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents UserCount As Label
    Friend WithEvents FilePathsTabPage As TabPage
    Friend WithEvents Remove As Button
    Friend WithEvents AddFileButton As Button
    Friend WithEvents FilePathDataGridView As DataGridView
    Friend WithEvents FilePath As DataGridViewTextBoxColumn
    Friend WithEvents IsEnabled As DataGridViewCheckBoxColumn
    Friend WithEvents FilePathBindingSource As BindingSource
    Friend WithEvents ChangePasswordTabPage As TabPage
    Friend WithEvents Label16 As Label
    Friend WithEvents ConfirmTextBox As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents PasswordTextBox As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents PasswordProtectCheckbox As CheckBox
    Friend WithEvents FeaturesTabPage As TabPage
End Class
End Namespace
