Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InsightMsgBox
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
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.MessagePicture = New System.Windows.Forms.PictureBox()
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.DetailTextbox = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.DontShowAgainCheckbox = New System.Windows.Forms.CheckBox()
        Me.DetailsButton = New System.Windows.Forms.Button()
        CType(Me.MessagePicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.Location = New System.Drawing.Point(241, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(84, 27)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'MessagePicture
        '
        Me.MessagePicture.Image = My.Resources.WarningImage
        Me.MessagePicture.Location = New System.Drawing.Point(8, 8)
        Me.MessagePicture.Name = "MessagePicture"
        Me.MessagePicture.Size = New System.Drawing.Size(38, 39)
        Me.MessagePicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.MessagePicture.TabIndex = 1
        Me.MessagePicture.TabStop = False
        '
        'MessageLabel
        '
        Me.MessageLabel.AutoSize = True
        Me.MessageLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.163636!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MessageLabel.Location = New System.Drawing.Point(59, 5)
        Me.MessageLabel.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.MessageLabel.MaximumSize = New System.Drawing.Size(421, 832)
        Me.MessageLabel.MinimumSize = New System.Drawing.Size(200, 42)
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Size = New System.Drawing.Size(200, 42)
        Me.MessageLabel.TabIndex = 2
        Me.MessageLabel.Text = "Message"
        Me.MessageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DetailTextbox
        '
        Me.DetailTextbox.Location = New System.Drawing.Point(59, 70)
        Me.DetailTextbox.Margin = New System.Windows.Forms.Padding(10, 20, 2, 10)
        Me.DetailTextbox.Multiline = True
        Me.DetailTextbox.Name = "DetailTextbox"
        Me.DetailTextbox.ReadOnly = True
        Me.DetailTextbox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DetailTextbox.Size = New System.Drawing.Size(421, 212)
        Me.DetailTextbox.TabIndex = 3
        Me.DetailTextbox.Visible = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.MessagePicture, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.MessageLabel, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.DetailTextbox, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel1, 1, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(10, 10)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel1.MinimumSize = New System.Drawing.Size(470, 90)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Padding = New System.Windows.Forms.Padding(5)
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(562, 354)
        Me.TableLayoutPanel1.TabIndex = 4
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.Controls.Add(Me.DontShowAgainCheckbox)
        Me.FlowLayoutPanel1.Controls.Add(Me.DetailsButton)
        Me.FlowLayoutPanel1.Controls.Add(Me.OK_Button)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(227, 314)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(2)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(328, 33)
        Me.FlowLayoutPanel1.TabIndex = 4
        '
        'DontShowAgainCheckbox
        '
        Me.DontShowAgainCheckbox.AutoSize = True
        Me.DontShowAgainCheckbox.Location = New System.Drawing.Point(2, 2)
        Me.DontShowAgainCheckbox.Margin = New System.Windows.Forms.Padding(2)
        Me.DontShowAgainCheckbox.Name = "DontShowAgainCheckbox"
        Me.DontShowAgainCheckbox.Size = New System.Drawing.Size(144, 17)
        Me.DontShowAgainCheckbox.TabIndex = 2
        Me.DontShowAgainCheckbox.Text = "Don't show me this again"
        Me.DontShowAgainCheckbox.UseVisualStyleBackColor = True
        '
        'DetailsButton
        '
        Me.DetailsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DetailsButton.Image = My.Resources.DownArrow
        Me.DetailsButton.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.DetailsButton.Location = New System.Drawing.Point(151, 3)
        Me.DetailsButton.Name = "DetailsButton"
        Me.DetailsButton.Padding = New System.Windows.Forms.Padding(0, 0, 6, 0)
        Me.DetailsButton.Size = New System.Drawing.Size(84, 27)
        Me.DetailsButton.TabIndex = 1
        Me.DetailsButton.Text = "Details"
        '
        'InsightMsgBox
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(572, 364)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(500, 149)
        Me.Name = "InsightMsgBox"
        Me.Padding = New System.Windows.Forms.Padding(10, 10, 0, 0)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        CType(Me.MessagePicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents MessagePicture As System.Windows.Forms.PictureBox
    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    Friend WithEvents DetailTextbox As System.Windows.Forms.TextBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents DetailsButton As System.Windows.Forms.Button
    Friend WithEvents DontShowAgainCheckbox As System.Windows.Forms.CheckBox

End Class
End Namespace
