Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CountersDialog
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
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.HitsTextBox = New System.Windows.Forms.TextBox()
        Me.NodesTextBox = New System.Windows.Forms.TextBox()
        Me.EntriesTextBox = New System.Windows.Forms.TextBox()
        Me.MissesTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ResultTimeTextBox = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.PrefetchTimeTextBox = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ResultCountTextBox = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.PrefetchCountTextBox = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.RefreshTimeTextBox = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 50
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 34)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Hits"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 70)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 17)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Misses"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.HitsTextBox)
        Me.GroupBox1.Controls.Add(Me.NodesTextBox)
        Me.GroupBox1.Controls.Add(Me.EntriesTextBox)
        Me.GroupBox1.Controls.Add(Me.MissesTextBox)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 15)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Size = New System.Drawing.Size(336, 175)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Cache Counters"
        '
        'HitsTextBox
        '
        Me.HitsTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.HitsTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.HitsTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.HitsTextBox.Location = New System.Drawing.Point(168, 39)
        Me.HitsTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.HitsTextBox.Name = "HitsTextBox"
        Me.HitsTextBox.ReadOnly = True
        Me.HitsTextBox.Size = New System.Drawing.Size(145, 15)
        Me.HitsTextBox.TabIndex = 1
        Me.HitsTextBox.Text = "0"
        Me.HitsTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'NodesTextBox
        '
        Me.NodesTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.NodesTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.NodesTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.NodesTextBox.Location = New System.Drawing.Point(168, 138)
        Me.NodesTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.NodesTextBox.Name = "NodesTextBox"
        Me.NodesTextBox.ReadOnly = True
        Me.NodesTextBox.Size = New System.Drawing.Size(145, 15)
        Me.NodesTextBox.TabIndex = 7
        Me.NodesTextBox.Text = "0"
        Me.NodesTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EntriesTextBox
        '
        Me.EntriesTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.EntriesTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.EntriesTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.EntriesTextBox.Location = New System.Drawing.Point(168, 103)
        Me.EntriesTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.EntriesTextBox.Name = "EntriesTextBox"
        Me.EntriesTextBox.ReadOnly = True
        Me.EntriesTextBox.Size = New System.Drawing.Size(145, 15)
        Me.EntriesTextBox.TabIndex = 5
        Me.EntriesTextBox.Text = "0"
        Me.EntriesTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'MissesTextBox
        '
        Me.MissesTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.MissesTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MissesTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.MissesTextBox.Location = New System.Drawing.Point(168, 70)
        Me.MissesTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.MissesTextBox.Name = "MissesTextBox"
        Me.MissesTextBox.ReadOnly = True
        Me.MissesTextBox.Size = New System.Drawing.Size(145, 15)
        Me.MissesTextBox.TabIndex = 3
        Me.MissesTextBox.Text = "0"
        Me.MissesTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(19, 138)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(49, 17)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Nodes"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 103)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 17)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Entries"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ResultTimeTextBox)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.PrefetchTimeTextBox)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.ResultCountTextBox)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.PrefetchCountTextBox)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(16, 197)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Size = New System.Drawing.Size(336, 176)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Database Counters"
        '
        'ResultTimeTextBox
        '
        Me.ResultTimeTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.ResultTimeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ResultTimeTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ResultTimeTextBox.Location = New System.Drawing.Point(168, 143)
        Me.ResultTimeTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.ResultTimeTextBox.Name = "ResultTimeTextBox"
        Me.ResultTimeTextBox.ReadOnly = True
        Me.ResultTimeTextBox.Size = New System.Drawing.Size(145, 15)
        Me.ResultTimeTextBox.TabIndex = 7
        Me.ResultTimeTextBox.Text = "0"
        Me.ResultTimeTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(20, 143)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(125, 17)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Result Time (Sec.)"
        '
        'PrefetchTimeTextBox
        '
        Me.PrefetchTimeTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.PrefetchTimeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.PrefetchTimeTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PrefetchTimeTextBox.Location = New System.Drawing.Point(168, 74)
        Me.PrefetchTimeTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.PrefetchTimeTextBox.Name = "PrefetchTimeTextBox"
        Me.PrefetchTimeTextBox.ReadOnly = True
        Me.PrefetchTimeTextBox.Size = New System.Drawing.Size(145, 15)
        Me.PrefetchTimeTextBox.TabIndex = 3
        Me.PrefetchTimeTextBox.Text = "0"
        Me.PrefetchTimeTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(20, 74)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(138, 17)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "Prefetch Time (Sec.)"
        '
        'ResultCountTextBox
        '
        Me.ResultCountTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.ResultCountTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ResultCountTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ResultCountTextBox.Location = New System.Drawing.Point(168, 108)
        Me.ResultCountTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.ResultCountTextBox.Name = "ResultCountTextBox"
        Me.ResultCountTextBox.ReadOnly = True
        Me.ResultCountTextBox.Size = New System.Drawing.Size(145, 15)
        Me.ResultCountTextBox.TabIndex = 5
        Me.ResultCountTextBox.Text = "0"
        Me.ResultCountTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(20, 108)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 17)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Result Queries"
        '
        'PrefetchCountTextBox
        '
        Me.PrefetchCountTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.PrefetchCountTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.PrefetchCountTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PrefetchCountTextBox.Location = New System.Drawing.Point(168, 42)
        Me.PrefetchCountTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.PrefetchCountTextBox.Name = "PrefetchCountTextBox"
        Me.PrefetchCountTextBox.ReadOnly = True
        Me.PrefetchCountTextBox.Size = New System.Drawing.Size(145, 15)
        Me.PrefetchCountTextBox.TabIndex = 1
        Me.PrefetchCountTextBox.Text = "0"
        Me.PrefetchCountTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(20, 42)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(115, 17)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Prefetch Queries"
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(254, 465)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(100, 28)
        Me.CloseButton.TabIndex = 0
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.RefreshTimeTextBox)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Location = New System.Drawing.Point(16, 381)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(336, 70)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Refresh Counters"
        '
        'RefreshTimeTextBox
        '
        Me.RefreshTimeTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.RefreshTimeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RefreshTimeTextBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RefreshTimeTextBox.Location = New System.Drawing.Point(194, 36)
        Me.RefreshTimeTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.RefreshTimeTextBox.Name = "RefreshTimeTextBox"
        Me.RefreshTimeTextBox.ReadOnly = True
        Me.RefreshTimeTextBox.Size = New System.Drawing.Size(119, 15)
        Me.RefreshTimeTextBox.TabIndex = 7
        Me.RefreshTimeTextBox.Text = "0"
        Me.RefreshTimeTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(20, 36)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(166, 17)
        Me.Label9.TabIndex = 6
        Me.Label9.Text = "Last Refresh Time (Sec.)"
        '
        'CountersDialog
        '
        Me.AcceptButton = Me.CloseButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(367, 506)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CountersDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Diagnostics"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Timer1 As Timer
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents NodesTextBox As TextBox
    Friend WithEvents EntriesTextBox As TextBox
    Friend WithEvents MissesTextBox As TextBox
    Friend WithEvents HitsTextBox As TextBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents PrefetchCountTextBox As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents ResultCountTextBox As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents PrefetchTimeTextBox As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents ResultTimeTextBox As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents CloseButton As Button
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents RefreshTimeTextBox As TextBox
    Friend WithEvents Label9 As Label
End Class
End Namespace
