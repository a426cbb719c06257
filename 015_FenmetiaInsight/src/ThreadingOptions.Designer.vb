Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThreadingOptions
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
        Me.NoThreadsLabel = New System.Windows.Forms.Label()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.EnableCheckBox = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ManualThreadingRadioButton = New System.Windows.Forms.RadioButton()
        Me.AllProcessorsThreadingRadioButton = New System.Windows.Forms.RadioButton()
        Me.closeButton = New System.Windows.Forms.Button()
        Me.okButton = New System.Windows.Forms.Button()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'NoThreadsLabel
        '
        Me.NoThreadsLabel.AutoSize = True
        Me.NoThreadsLabel.Enabled = False
        Me.NoThreadsLabel.Location = New System.Drawing.Point(19, 28)
        Me.NoThreadsLabel.Name = "NoThreadsLabel"
        Me.NoThreadsLabel.Size = New System.Drawing.Size(148, 13)
        Me.NoThreadsLabel.TabIndex = 1
        Me.NoThreadsLabel.Text = "Number of calculation threads"
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Enabled = False
        Me.NumericUpDown1.Location = New System.Drawing.Point(142, 71)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {1024, 0, 0, 0})
        Me.NumericUpDown1.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(45, 20)
        Me.NumericUpDown1.TabIndex = 4
        Me.NumericUpDown1.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'EnableCheckBox
        '
        Me.EnableCheckBox.AutoSize = True
        Me.EnableCheckBox.Checked = True
        Me.EnableCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.EnableCheckBox.Location = New System.Drawing.Point(7, 0)
        Me.EnableCheckBox.Name = "EnableCheckBox"
        Me.EnableCheckBox.Size = New System.Drawing.Size(182, 17)
        Me.EnableCheckBox.TabIndex = 0
        Me.EnableCheckBox.Text = "Enable m&ulti-threaded calculation"
        Me.EnableCheckBox.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.NoThreadsLabel)
        Me.GroupBox1.Controls.Add(Me.NumericUpDown1)
        Me.GroupBox1.Controls.Add(Me.EnableCheckBox)
        Me.GroupBox1.Controls.Add(Me.ManualThreadingRadioButton)
        Me.GroupBox1.Controls.Add(Me.AllProcessorsThreadingRadioButton)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(267, 104)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        '
        'ManualThreadingRadioButton
        '
        Me.ManualThreadingRadioButton.AutoSize = True
        Me.ManualThreadingRadioButton.Enabled = False
        Me.ManualThreadingRadioButton.Location = New System.Drawing.Point(33, 72)
        Me.ManualThreadingRadioButton.Name = "ManualThreadingRadioButton"
        Me.ManualThreadingRadioButton.Size = New System.Drawing.Size(60, 17)
        Me.ManualThreadingRadioButton.TabIndex = 3
        Me.ManualThreadingRadioButton.Text = "&Manual"
        Me.ManualThreadingRadioButton.UseVisualStyleBackColor = True
        '
        'AllProcessorsThreadingRadioButton
        '
        Me.AllProcessorsThreadingRadioButton.AutoSize = True
        Me.AllProcessorsThreadingRadioButton.Checked = True
        Me.AllProcessorsThreadingRadioButton.Enabled = False
        Me.AllProcessorsThreadingRadioButton.Location = New System.Drawing.Point(33, 48)
        Me.AllProcessorsThreadingRadioButton.Name = "AllProcessorsThreadingRadioButton"
        Me.AllProcessorsThreadingRadioButton.Size = New System.Drawing.Size(212, 17)
        Me.AllProcessorsThreadingRadioButton.TabIndex = 2
        Me.AllProcessorsThreadingRadioButton.TabStop = True
        Me.AllProcessorsThreadingRadioButton.Text = "Use all &processors on this computer: {0}"
        Me.AllProcessorsThreadingRadioButton.UseVisualStyleBackColor = True
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(204, 125)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(75, 23)
        Me.closeButton.TabIndex = 1
        Me.closeButton.Text = "Cancel"
        Me.closeButton.UseVisualStyleBackColor = True
        '
        'okButton
        '
        Me.okButton.Location = New System.Drawing.Point(123, 125)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(75, 23)
        Me.okButton.TabIndex = 0
        Me.okButton.Text = "OK"
        Me.okButton.UseVisualStyleBackColor = True
        '
        'ThreadingOptions
        '
        Me.AcceptButton = Me.okButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.closeButton
        Me.ClientSize = New System.Drawing.Size(290, 156)
        Me.Controls.Add(Me.okButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "ThreadingOptions"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Multi-threading Options"
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents NoThreadsLabel As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents EnableCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ManualThreadingRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents AllProcessorsThreadingRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents closeButton As System.Windows.Forms.Button
    Friend WithEvents okButton As System.Windows.Forms.Button
End Class
End Namespace
