Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutomationTestEmail
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AutomationTestEmail))
        Me.EmailTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.EmailToTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.EmailBodyTextBox = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.EmailSubjectTextBox = New System.Windows.Forms.TextBox()
        Me.EmailFromTextBox = New System.Windows.Forms.TextBox()
        Me.EmailFromLabel = New System.Windows.Forms.Label()
        Me.EmailToLabel = New System.Windows.Forms.Label()
        Me.ButtonSend = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.EmailTableLayoutPanel.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'EmailTableLayoutPanel
        '
        resources.ApplyResources(Me.EmailTableLayoutPanel, "EmailTableLayoutPanel")
        Me.EmailTableLayoutPanel.Controls.Add(Me.EmailToTextBox, 1, 0)
        Me.EmailTableLayoutPanel.Controls.Add(Me.Label4, 0, 3)
        Me.EmailTableLayoutPanel.Controls.Add(Me.EmailBodyTextBox, 1, 3)
        Me.EmailTableLayoutPanel.Controls.Add(Me.Label3, 0, 2)
        Me.EmailTableLayoutPanel.Controls.Add(Me.EmailSubjectTextBox, 1, 2)
        Me.EmailTableLayoutPanel.Controls.Add(Me.EmailFromTextBox, 1, 1)
        Me.EmailTableLayoutPanel.Controls.Add(Me.EmailFromLabel, 0, 1)
        Me.EmailTableLayoutPanel.Controls.Add(Me.EmailToLabel, 0, 0)
        Me.EmailTableLayoutPanel.Name = "EmailTableLayoutPanel"
        '
        'EmailToTextBox
        '
        resources.ApplyResources(Me.EmailToTextBox, "EmailToTextBox")
        Me.EmailToTextBox.Name = "EmailToTextBox"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'EmailBodyTextBox
        '
        Me.EmailBodyTextBox.AcceptsReturn = True
        resources.ApplyResources(Me.EmailBodyTextBox, "EmailBodyTextBox")
        Me.EmailBodyTextBox.Name = "EmailBodyTextBox"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'EmailSubjectTextBox
        '
        resources.ApplyResources(Me.EmailSubjectTextBox, "EmailSubjectTextBox")
        Me.EmailSubjectTextBox.Name = "EmailSubjectTextBox"
        '
        'EmailFromTextBox
        '
        resources.ApplyResources(Me.EmailFromTextBox, "EmailFromTextBox")
        Me.EmailFromTextBox.Name = "EmailFromTextBox"
        '
        'EmailFromLabel
        '
        resources.ApplyResources(Me.EmailFromLabel, "EmailFromLabel")
        Me.EmailFromLabel.Name = "EmailFromLabel"
        '
        'EmailToLabel
        '
        resources.ApplyResources(Me.EmailToLabel, "EmailToLabel")
        Me.EmailToLabel.Name = "EmailToLabel"
        '
        'ButtonSend
        '
        resources.ApplyResources(Me.ButtonSend, "ButtonSend")
        Me.ButtonSend.Name = "ButtonSend"
        Me.ButtonSend.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        resources.ApplyResources(Me.ButtonCancel, "ButtonCancel")
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonCancel)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonSend)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'FlowLayoutPanel2
        '
        resources.ApplyResources(Me.FlowLayoutPanel2, "FlowLayoutPanel2")
        Me.FlowLayoutPanel2.Controls.Add(Me.EmailTableLayoutPanel)
        Me.FlowLayoutPanel2.Controls.Add(Me.FlowLayoutPanel1)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        '
        'AutomationTestEmail
        '
        Me.AcceptButton = Me.ButtonSend
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.Controls.Add(Me.FlowLayoutPanel2)
        Me.Name = "AutomationTestEmail"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.EmailTableLayoutPanel.ResumeLayout(False)
        Me.EmailTableLayoutPanel.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents EmailTableLayoutPanel As TableLayoutPanel
    Friend WithEvents EmailFromLabel As Label
    Friend WithEvents EmailFromTextBox As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents EmailSubjectTextBox As TextBox
    Friend WithEvents EmailBodyTextBox As TextBox
    Friend WithEvents ButtonSend As Button
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents EmailToTextBox As TextBox
    Friend WithEvents EmailToLabel As Label
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
End Class
End Namespace
