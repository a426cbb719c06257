Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class EditFilterItemDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EditFilterItemDialog))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ColumnNameTextBox = New System.Windows.Forms.TextBox()
        Me.FilterGroupBox = New System.Windows.Forms.GroupBox()
        Me.FilterFlowLayoutPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.EqualRadioButton = New System.Windows.Forms.RadioButton()
        Me.NotEqualButton = New System.Windows.Forms.RadioButton()
        Me.LessThanRadioButton = New System.Windows.Forms.RadioButton()
        Me.GreaterThanRadioButton = New System.Windows.Forms.RadioButton()
        Me.LessThanEqualRadioButton = New System.Windows.Forms.RadioButton()
        Me.GreaterThanEqualRadioButton = New System.Windows.Forms.RadioButton()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.FlowLayoutPanel4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.FilterGroupBox.SuspendLayout()
        Me.FilterFlowLayoutPanel.SuspendLayout()
        Me.FlowLayoutPanel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ColumnNameTextBox, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.FilterGroupBox, 0, 2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Name = "Label1"
        '
        'ColumnNameTextBox
        '
        resources.ApplyResources(Me.ColumnNameTextBox, "ColumnNameTextBox")
        Me.ColumnNameTextBox.Name = "ColumnNameTextBox"
        '
        'FilterGroupBox
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.FilterGroupBox, 2)
        Me.FilterGroupBox.Controls.Add(Me.FilterFlowLayoutPanel)
        resources.ApplyResources(Me.FilterGroupBox, "FilterGroupBox")
        Me.FilterGroupBox.Name = "FilterGroupBox"
        Me.FilterGroupBox.TabStop = False
        '
        'FilterFlowLayoutPanel
        '
        Me.FilterFlowLayoutPanel.Controls.Add(Me.EqualRadioButton)
        Me.FilterFlowLayoutPanel.Controls.Add(Me.NotEqualButton)
        Me.FilterFlowLayoutPanel.Controls.Add(Me.LessThanRadioButton)
        Me.FilterFlowLayoutPanel.Controls.Add(Me.GreaterThanRadioButton)
        Me.FilterFlowLayoutPanel.Controls.Add(Me.LessThanEqualRadioButton)
        Me.FilterFlowLayoutPanel.Controls.Add(Me.GreaterThanEqualRadioButton)
        Me.FilterFlowLayoutPanel.Controls.Add(Me.FlowLayoutPanel2)
        resources.ApplyResources(Me.FilterFlowLayoutPanel, "FilterFlowLayoutPanel")
        Me.FilterFlowLayoutPanel.Name = "FilterFlowLayoutPanel"
        '
        'EqualRadioButton
        '
        resources.ApplyResources(Me.EqualRadioButton, "EqualRadioButton")
        Me.EqualRadioButton.Name = "EqualRadioButton"
        Me.EqualRadioButton.TabStop = True
        Me.EqualRadioButton.Tag = "="
        Me.EqualRadioButton.UseVisualStyleBackColor = True
        '
        'NotEqualButton
        '
        resources.ApplyResources(Me.NotEqualButton, "NotEqualButton")
        Me.NotEqualButton.Name = "NotEqualButton"
        Me.NotEqualButton.TabStop = True
        Me.NotEqualButton.Tag = "<>"
        Me.NotEqualButton.UseVisualStyleBackColor = True
        '
        'LessThanRadioButton
        '
        resources.ApplyResources(Me.LessThanRadioButton, "LessThanRadioButton")
        Me.LessThanRadioButton.Name = "LessThanRadioButton"
        Me.LessThanRadioButton.TabStop = True
        Me.LessThanRadioButton.Tag = "<"
        Me.LessThanRadioButton.UseVisualStyleBackColor = True
        '
        'GreaterThanRadioButton
        '
        resources.ApplyResources(Me.GreaterThanRadioButton, "GreaterThanRadioButton")
        Me.GreaterThanRadioButton.Name = "GreaterThanRadioButton"
        Me.GreaterThanRadioButton.TabStop = True
        Me.GreaterThanRadioButton.Tag = ">"
        Me.GreaterThanRadioButton.UseVisualStyleBackColor = True
        '
        'LessThanEqualRadioButton
        '
        resources.ApplyResources(Me.LessThanEqualRadioButton, "LessThanEqualRadioButton")
        Me.LessThanEqualRadioButton.Name = "LessThanEqualRadioButton"
        Me.LessThanEqualRadioButton.TabStop = True
        Me.LessThanEqualRadioButton.Tag = "<="
        Me.LessThanEqualRadioButton.UseVisualStyleBackColor = True
        '
        'GreaterThanEqualRadioButton
        '
        resources.ApplyResources(Me.GreaterThanEqualRadioButton, "GreaterThanEqualRadioButton")
        Me.GreaterThanEqualRadioButton.BackColor = System.Drawing.Color.Transparent
        Me.GreaterThanEqualRadioButton.Name = "GreaterThanEqualRadioButton"
        Me.GreaterThanEqualRadioButton.TabStop = True
        Me.GreaterThanEqualRadioButton.Tag = ">="
        Me.GreaterThanEqualRadioButton.UseVisualStyleBackColor = False
        '
        'FlowLayoutPanel2
        '
        resources.ApplyResources(Me.FlowLayoutPanel2, "FlowLayoutPanel2")
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        '
        'FlowLayoutPanel4
        '
        resources.ApplyResources(Me.FlowLayoutPanel4, "FlowLayoutPanel4")
        Me.FlowLayoutPanel4.Controls.Add(Me.CancelBtn)
        Me.FlowLayoutPanel4.Controls.Add(Me.OKButton)
        Me.FlowLayoutPanel4.Name = "FlowLayoutPanel4"
        '
        'CancelBtn
        '
        resources.ApplyResources(Me.CancelBtn, "CancelBtn")
        Me.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        resources.ApplyResources(Me.OKButton, "OKButton")
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Name = "OKButton"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'EditFilterItemDialog
        '
        Me.AcceptButton = Me.OKButton
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelBtn
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.FlowLayoutPanel4)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.Name = "EditFilterItemDialog"
        Me.ShowIcon = False
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.FilterGroupBox.ResumeLayout(False)
        Me.FilterFlowLayoutPanel.ResumeLayout(False)
        Me.FilterFlowLayoutPanel.PerformLayout()
        Me.FlowLayoutPanel4.ResumeLayout(False)
        Me.FlowLayoutPanel4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents FilterGroupBox As GroupBox
    Friend WithEvents ColumnNameTextBox As TextBox
    Friend WithEvents GreaterThanEqualRadioButton As RadioButton
    Friend WithEvents LessThanEqualRadioButton As RadioButton
    Friend WithEvents GreaterThanRadioButton As RadioButton
    Friend WithEvents LessThanRadioButton As RadioButton
    Friend WithEvents EqualRadioButton As RadioButton
    Friend WithEvents FilterFlowLayoutPanel As FlowLayoutPanel
    Friend WithEvents NotEqualButton As RadioButton
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel4 As FlowLayoutPanel
    Friend WithEvents CancelBtn As Button
    Friend WithEvents OKButton As Button
End Class
End Namespace
