<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DefineBudgetRanges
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DefineBudgetRanges))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SegmentsGroupBox = New System.Windows.Forms.GroupBox()
        Me.AccountDetailRadioButton = New System.Windows.Forms.RadioButton()
        Me.NominalDetailRadioButton = New System.Windows.Forms.RadioButton()
        Me.NominalSegmentsGroupBox = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.MinNomLengthNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.NominalSegment1TextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.AccountSegmentsGroupBox = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.MinAccountLengthNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.AccountSegment1TextBox = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.BudgetCodeTextBox = New System.Windows.Forms.TextBox()
        Me.PeriodTextBox = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.ClearButton = New System.Windows.Forms.Button()
        Me.BudgetCodeButton = New Fenmetia.Insight.RefEditButtonControl()
        Me.PeriodButton = New Fenmetia.Insight.RefEditButtonControl()
        Me.NominalSegment1Button = New Fenmetia.Insight.RefEditButtonControl()
        Me.AccountSegment1Button = New Fenmetia.Insight.RefEditButtonControl()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SegmentsGroupBox.SuspendLayout()
        Me.NominalSegmentsGroupBox.SuspendLayout()
        CType(Me.MinNomLengthNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AccountSegmentsGroupBox.SuspendLayout()
        CType(Me.MinAccountLengthNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(323, 193)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(195, 36)
        Me.TableLayoutPanel1.TabIndex = 10
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(4, 5)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(89, 26)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "&OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(101, 5)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(89, 26)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "&Cancel"
        '
        'SegmentsGroupBox
        '
        Me.SegmentsGroupBox.Controls.Add(Me.AccountDetailRadioButton)
        Me.SegmentsGroupBox.Controls.Add(Me.NominalDetailRadioButton)
        Me.SegmentsGroupBox.Location = New System.Drawing.Point(13, 13)
        Me.SegmentsGroupBox.Name = "SegmentsGroupBox"
        Me.SegmentsGroupBox.Size = New System.Drawing.Size(243, 66)
        Me.SegmentsGroupBox.TabIndex = 0
        Me.SegmentsGroupBox.TabStop = False
        Me.SegmentsGroupBox.Text = "Budget Detail"
        '
        'AccountDetailRadioButton
        '
        Me.AccountDetailRadioButton.AutoSize = True
        Me.AccountDetailRadioButton.Location = New System.Drawing.Point(136, 28)
        Me.AccountDetailRadioButton.Name = "AccountDetailRadioButton"
        Me.AccountDetailRadioButton.Size = New System.Drawing.Size(49, 14)
        Me.AccountDetailRadioButton.TabIndex = 2
        Me.AccountDetailRadioButton.Text = "Account"
        Me.AccountDetailRadioButton.UseVisualStyleBackColor = True
        '
        'NominalDetailRadioButton
        '
        Me.NominalDetailRadioButton.AutoSize = True
        Me.NominalDetailRadioButton.Checked = True
        Me.NominalDetailRadioButton.Location = New System.Drawing.Point(26, 28)
        Me.NominalDetailRadioButton.Name = "NominalDetailRadioButton"
        Me.NominalDetailRadioButton.Size = New System.Drawing.Size(47, 14)
        Me.NominalDetailRadioButton.TabIndex = 1
        Me.NominalDetailRadioButton.TabStop = True
        Me.NominalDetailRadioButton.Text = "Nominal"
        Me.NominalDetailRadioButton.UseVisualStyleBackColor = True
        '
        'NominalSegmentsGroupBox
        '
        Me.NominalSegmentsGroupBox.Controls.Add(Me.NominalSegment1Button)
        Me.NominalSegmentsGroupBox.Controls.Add(Me.Label5)
        Me.NominalSegmentsGroupBox.Controls.Add(Me.MinNomLengthNumericUpDown)
        Me.NominalSegmentsGroupBox.Controls.Add(Me.NominalSegment1TextBox)
        Me.NominalSegmentsGroupBox.Controls.Add(Me.Label1)
        Me.NominalSegmentsGroupBox.Location = New System.Drawing.Point(13, 95)
        Me.NominalSegmentsGroupBox.Name = "NominalSegmentsGroupBox"
        Me.NominalSegmentsGroupBox.Size = New System.Drawing.Size(243, 88)
        Me.NominalSegmentsGroupBox.TabIndex = 7
        Me.NominalSegmentsGroupBox.TabStop = False
        Me.NominalSegmentsGroupBox.Text = "Nominals"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(4, 51)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(98, 15)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Minimum Length"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MinNomLengthNumericUpDown
        '
        Me.MinNomLengthNumericUpDown.Location = New System.Drawing.Point(108, 50)
        Me.MinNomLengthNumericUpDown.Name = "MinNomLengthNumericUpDown"
        Me.MinNomLengthNumericUpDown.Size = New System.Drawing.Size(56, 20)
        Me.MinNomLengthNumericUpDown.TabIndex = 4
        '
        'NominalSegment1TextBox
        '
        Me.NominalSegment1TextBox.Location = New System.Drawing.Point(108, 24)
        Me.NominalSegment1TextBox.Name = "NominalSegment1TextBox"
        Me.NominalSegment1TextBox.Size = New System.Drawing.Size(90, 20)
        Me.NominalSegment1TextBox.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(98, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Cell(s)"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'AccountSegmentsGroupBox
        '
        Me.AccountSegmentsGroupBox.Controls.Add(Me.AccountSegment1Button)
        Me.AccountSegmentsGroupBox.Controls.Add(Me.Label6)
        Me.AccountSegmentsGroupBox.Controls.Add(Me.MinAccountLengthNumericUpDown)
        Me.AccountSegmentsGroupBox.Controls.Add(Me.AccountSegment1TextBox)
        Me.AccountSegmentsGroupBox.Controls.Add(Me.Label10)
        Me.AccountSegmentsGroupBox.Location = New System.Drawing.Point(271, 95)
        Me.AccountSegmentsGroupBox.Name = "AccountSegmentsGroupBox"
        Me.AccountSegmentsGroupBox.Size = New System.Drawing.Size(241, 88)
        Me.AccountSegmentsGroupBox.TabIndex = 8
        Me.AccountSegmentsGroupBox.TabStop = False
        Me.AccountSegmentsGroupBox.Text = "Accounts"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(6, 52)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(95, 13)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Minimum Length"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MinAccountLengthNumericUpDown
        '
        Me.MinAccountLengthNumericUpDown.Location = New System.Drawing.Point(107, 50)
        Me.MinAccountLengthNumericUpDown.Name = "MinAccountLengthNumericUpDown"
        Me.MinAccountLengthNumericUpDown.Size = New System.Drawing.Size(56, 20)
        Me.MinAccountLengthNumericUpDown.TabIndex = 4
        '
        'AccountSegment1TextBox
        '
        Me.AccountSegment1TextBox.Location = New System.Drawing.Point(107, 24)
        Me.AccountSegment1TextBox.Name = "AccountSegment1TextBox"
        Me.AccountSegment1TextBox.Size = New System.Drawing.Size(90, 20)
        Me.AccountSegment1TextBox.TabIndex = 1
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(6, 28)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(95, 17)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Cell(s)"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(277, 25)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(95, 20)
        Me.Label11.TabIndex = 1
        Me.Label11.Text = "Budget Code Cell"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BudgetCodeTextBox
        '
        Me.BudgetCodeTextBox.Location = New System.Drawing.Point(378, 26)
        Me.BudgetCodeTextBox.Name = "BudgetCodeTextBox"
        Me.BudgetCodeTextBox.Size = New System.Drawing.Size(90, 20)
        Me.BudgetCodeTextBox.TabIndex = 2
        '
        'PeriodTextBox
        '
        Me.PeriodTextBox.Location = New System.Drawing.Point(378, 52)
        Me.PeriodTextBox.Name = "PeriodTextBox"
        Me.PeriodTextBox.Size = New System.Drawing.Size(90, 20)
        Me.PeriodTextBox.TabIndex = 5
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(277, 51)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(95, 20)
        Me.Label12.TabIndex = 4
        Me.Label12.Text = "Period Cell(s)"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ClearButton
        '
        Me.ClearButton.AutoSize = True
        Me.ClearButton.Location = New System.Drawing.Point(13, 197)
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(104, 26)
        Me.ClearButton.TabIndex = 9
        Me.ClearButton.Text = "&Clear"
        Me.ClearButton.UseVisualStyleBackColor = True
        '
        'BudgetCodeButton
        '
        Me.BudgetCodeButton.BackgroundImage = CType(resources.GetObject("BudgetCodeButton.BackgroundImage"), System.Drawing.Image)
        Me.BudgetCodeButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.BudgetCodeButton.Location = New System.Drawing.Point(471, 25)
        Me.BudgetCodeButton.Name = "BudgetCodeButton"
        Me.BudgetCodeButton.Size = New System.Drawing.Size(23, 22)
        Me.BudgetCodeButton.TabIndex = 3
        Me.BudgetCodeButton.UseVisualStyleBackColor = True
        '
        'PeriodButton
        '
        Me.PeriodButton.BackgroundImage = CType(resources.GetObject("PeriodButton.BackgroundImage"), System.Drawing.Image)
        Me.PeriodButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PeriodButton.Location = New System.Drawing.Point(471, 51)
        Me.PeriodButton.Name = "PeriodButton"
        Me.PeriodButton.Size = New System.Drawing.Size(23, 22)
        Me.PeriodButton.TabIndex = 6
        Me.PeriodButton.UseVisualStyleBackColor = True
        '
        'NominalSegment1Button
        '
        Me.NominalSegment1Button.BackgroundImage = CType(resources.GetObject("NominalSegment1Button.BackgroundImage"), System.Drawing.Image)
        Me.NominalSegment1Button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.NominalSegment1Button.Location = New System.Drawing.Point(201, 23)
        Me.NominalSegment1Button.Name = "NominalSegment1Button"
        Me.NominalSegment1Button.Size = New System.Drawing.Size(23, 22)
        Me.NominalSegment1Button.TabIndex = 2
        Me.NominalSegment1Button.UseVisualStyleBackColor = True
        '
        'AccountSegment1Button
        '
        Me.AccountSegment1Button.BackgroundImage = CType(resources.GetObject("AccountSegment1Button.BackgroundImage"), System.Drawing.Image)
        Me.AccountSegment1Button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AccountSegment1Button.Location = New System.Drawing.Point(200, 23)
        Me.AccountSegment1Button.Name = "AccountSegment1Button"
        Me.AccountSegment1Button.Size = New System.Drawing.Size(23, 22)
        Me.AccountSegment1Button.TabIndex = 2
        Me.AccountSegment1Button.UseVisualStyleBackColor = True
        '
        'DefineBudgetRanges
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(521, 234)
        Me.Controls.Add(Me.PeriodButton)
        Me.Controls.Add(Me.BudgetCodeButton)
        Me.Controls.Add(Me.ClearButton)
        Me.Controls.Add(Me.AccountSegmentsGroupBox)
        Me.Controls.Add(Me.NominalSegmentsGroupBox)
        Me.Controls.Add(Me.SegmentsGroupBox)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.PeriodTextBox)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.BudgetCodeTextBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DefineBudgetRanges"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Define Budget Ranges"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.SegmentsGroupBox.ResumeLayout(False)
        Me.SegmentsGroupBox.PerformLayout()
        Me.NominalSegmentsGroupBox.ResumeLayout(False)
        Me.NominalSegmentsGroupBox.PerformLayout()
        CType(Me.MinNomLengthNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AccountSegmentsGroupBox.ResumeLayout(False)
        Me.AccountSegmentsGroupBox.PerformLayout()
        CType(Me.MinAccountLengthNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents SegmentsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents AccountDetailRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents NominalDetailRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents NominalSegmentsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents NominalSegment1TextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents MinNomLengthNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents AccountSegmentsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents MinAccountLengthNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents AccountSegment1TextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents BudgetCodeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PeriodTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents NominalSegment1Button As Fenmetia.Insight.RefEditButtonControl
    Friend WithEvents AccountSegment1Button As Fenmetia.Insight.RefEditButtonControl
    Friend WithEvents BudgetCodeButton As Fenmetia.Insight.RefEditButtonControl
    Friend WithEvents PeriodButton As Fenmetia.Insight.RefEditButtonControl
End Class
