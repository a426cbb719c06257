Namespace Fenmetia.Insight
Partial Class ZeroSuppression
    Inherits ExtendedUserControl

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ZeroSuppression))
        Me.OptionsOutsidePanel = New System.Windows.Forms.Panel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.FlowLayoutPanel4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.AvoidZeroSuppressionRefEditButton = New Fenmetia.Insight.RefEditButtonControl()
        Me.ExcludeRangeTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ZeroSuppressionTextBox = New System.Windows.Forms.TextBox()
        Me.RefEditButtonControl1 = New Fenmetia.Insight.RefEditButtonControl()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.WorkbookRefreshCheckBox = New System.Windows.Forms.CheckBox()
        Me.TriggerCheckBox = New System.Windows.Forms.CheckBox()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.TriggerListView = New System.Windows.Forms.ListView()
        Me.NumberColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.RangeColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.FlowLayoutPanel3 = New System.Windows.Forms.FlowLayoutPanel()
        Me.AddTriggerButton = New System.Windows.Forms.Button()
        Me.DeleteTriggerButton = New System.Windows.Forms.Button()
        Me.EditTriggerButton = New System.Windows.Forms.Button()
        Me.OptionsInsideBottomPanel = New System.Windows.Forms.Panel()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.OptionsOutsidePanel.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.FlowLayoutPanel4.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.FlowLayoutPanel3.SuspendLayout()
        Me.OptionsInsideBottomPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'OptionsOutsidePanel
        '
        Me.OptionsOutsidePanel.AutoSize = True
        Me.OptionsOutsidePanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.OptionsOutsidePanel.Controls.Add(Me.TabControl1)
        Me.OptionsOutsidePanel.Controls.Add(Me.OptionsInsideBottomPanel)
        Me.OptionsOutsidePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OptionsOutsidePanel.Location = New System.Drawing.Point(0, 0)
        Me.OptionsOutsidePanel.Margin = New System.Windows.Forms.Padding(0)
        Me.OptionsOutsidePanel.Name = "OptionsOutsidePanel"
        Me.OptionsOutsidePanel.Padding = New System.Windows.Forms.Padding(5)
        Me.OptionsOutsidePanel.Size = New System.Drawing.Size(378, 366)
        Me.OptionsOutsidePanel.TabIndex = 1
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Location = New System.Drawing.Point(6, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(367, 318)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Panel1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(359, 292)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Suppression"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.AutoSize = True
        Me.Panel1.Controls.Add(Me.FlowLayoutPanel4)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.MinimumSize = New System.Drawing.Size(321, 165)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(7, 8, 10, 10)
        Me.Panel1.Size = New System.Drawing.Size(353, 286)
        Me.Panel1.TabIndex = 4
        '
        'FlowLayoutPanel4
        '
        Me.FlowLayoutPanel4.AutoSize = True
        Me.FlowLayoutPanel4.Controls.Add(Me.TableLayoutPanel3)
        Me.FlowLayoutPanel4.Controls.Add(Me.GroupBox1)
        Me.FlowLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel4.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel4.Location = New System.Drawing.Point(7, 8)
        Me.FlowLayoutPanel4.Name = "FlowLayoutPanel4"
        Me.FlowLayoutPanel4.Size = New System.Drawing.Size(336, 268)
        Me.FlowLayoutPanel4.TabIndex = 1
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 3
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 34.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 66.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.Controls.Add(Me.AvoidZeroSuppressionRefEditButton, 2, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.ExcludeRangeTextBox, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.ZeroSuppressionTextBox, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.RefEditButtonControl1, 2, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.Label2, 0, 1)
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(324, 65)
        Me.TableLayoutPanel3.TabIndex = 0
        '
        'AvoidZeroSuppressionRefEditButton
        '
        Me.AvoidZeroSuppressionRefEditButton.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.AvoidZeroSuppressionRefEditButton.AutoSize = False
        Me.AvoidZeroSuppressionRefEditButton.BackgroundImage = CType(resources.GetObject("AvoidZeroSuppressionRefEditButton.BackgroundImage"), System.Drawing.Image)
        Me.AvoidZeroSuppressionRefEditButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AvoidZeroSuppressionRefEditButton.Location = New System.Drawing.Point(299, 39)
        Me.AvoidZeroSuppressionRefEditButton.Margin = New System.Windows.Forms.Padding(3, 7, 3, 3)
        Me.AvoidZeroSuppressionRefEditButton.Name = "AvoidZeroSuppressionRefEditButton"
        Me.AvoidZeroSuppressionRefEditButton.Size = New System.Drawing.Size(21, 21)
        Me.AvoidZeroSuppressionRefEditButton.TabIndex = 5
        Me.AvoidZeroSuppressionRefEditButton.UseVisualStyleBackColor = True
        '
        'ExcludeRangeTextBox
        '
        Me.ExcludeRangeTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExcludeRangeTextBox.Location = New System.Drawing.Point(103, 40)
        Me.ExcludeRangeTextBox.Margin = New System.Windows.Forms.Padding(3, 7, 3, 3)
        Me.ExcludeRangeTextBox.Name = "ExcludeRangeTextBox"
        Me.ExcludeRangeTextBox.Size = New System.Drawing.Size(190, 20)
        Me.ExcludeRangeTextBox.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label1.AutoSize = True
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(3, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Suppress Range"
        '
        'ZeroSuppressionTextBox
        '
        Me.ZeroSuppressionTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ZeroSuppressionTextBox.Location = New System.Drawing.Point(103, 7)
        Me.ZeroSuppressionTextBox.Margin = New System.Windows.Forms.Padding(3, 7, 3, 3)
        Me.ZeroSuppressionTextBox.Name = "ZeroSuppressionTextBox"
        Me.ZeroSuppressionTextBox.Size = New System.Drawing.Size(190, 20)
        Me.ZeroSuppressionTextBox.TabIndex = 1
        '
        'RefEditButtonControl1
        '
        Me.RefEditButtonControl1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.RefEditButtonControl1.AutoSize = False
        Me.RefEditButtonControl1.BackgroundImage = CType(resources.GetObject("RefEditButtonControl1.BackgroundImage"), System.Drawing.Image)
        Me.RefEditButtonControl1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.RefEditButtonControl1.Location = New System.Drawing.Point(299, 7)
        Me.RefEditButtonControl1.Margin = New System.Windows.Forms.Padding(3, 7, 3, 3)
        Me.RefEditButtonControl1.Name = "RefEditButtonControl1"
        Me.RefEditButtonControl1.Size = New System.Drawing.Size(21, 21)
        Me.RefEditButtonControl1.TabIndex = 2
        Me.RefEditButtonControl1.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 39)
        Me.Label2.Name = "Label2"
        Me.Label2.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.Label2.Size = New System.Drawing.Size(80, 18)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Exclude Range"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.WorkbookRefreshCheckBox)
        Me.GroupBox1.Controls.Add(Me.TriggerCheckBox)
        Me.GroupBox1.Controls.Add(Me.FlowLayoutPanel2)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.GroupBox1.Location = New System.Drawing.Point(3, 74)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(324, 164)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Options"
        '
        'WorkbookRefreshCheckBox
        '
        Me.WorkbookRefreshCheckBox.AutoSize = True
        Me.WorkbookRefreshCheckBox.Location = New System.Drawing.Point(10, 19)
        Me.WorkbookRefreshCheckBox.Margin = New System.Windows.Forms.Padding(7, 3, 3, 3)
        Me.WorkbookRefreshCheckBox.Name = "WorkbookRefreshCheckBox"
        Me.WorkbookRefreshCheckBox.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.WorkbookRefreshCheckBox.Size = New System.Drawing.Size(170, 20)
        Me.WorkbookRefreshCheckBox.TabIndex = 6
        Me.WorkbookRefreshCheckBox.Text = "Suppress on workbook refresh"
        Me.WorkbookRefreshCheckBox.UseVisualStyleBackColor = True
        '
        'TriggerCheckBox
        '
        Me.TriggerCheckBox.AutoSize = True
        Me.TriggerCheckBox.BackColor = System.Drawing.Color.White
        Me.TriggerCheckBox.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TriggerCheckBox.Location = New System.Drawing.Point(10, 45)
        Me.TriggerCheckBox.Margin = New System.Windows.Forms.Padding(7, 3, 3, 3)
        Me.TriggerCheckBox.Name = "TriggerCheckBox"
        Me.TriggerCheckBox.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.TriggerCheckBox.Size = New System.Drawing.Size(148, 20)
        Me.TriggerCheckBox.TabIndex = 4
        Me.TriggerCheckBox.Text = "Suppress on cell changes"
        Me.TriggerCheckBox.UseVisualStyleBackColor = False
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.AutoSize = True
        Me.FlowLayoutPanel2.Controls.Add(Me.TriggerListView)
        Me.FlowLayoutPanel2.Controls.Add(Me.FlowLayoutPanel3)
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(0, 71)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(318, 90)
        Me.FlowLayoutPanel2.TabIndex = 5
        '
        'TriggerListView
        '
        Me.TriggerListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NumberColumnHeader, Me.RangeColumnHeader})
        Me.TriggerListView.FullRowSelect = True
        Me.TriggerListView.HideSelection = False
        Me.TriggerListView.Location = New System.Drawing.Point(3, 3)
        Me.TriggerListView.Name = "TriggerListView"
        Me.TriggerListView.Size = New System.Drawing.Size(230, 84)
        Me.TriggerListView.TabIndex = 2
        Me.TriggerListView.UseCompatibleStateImageBehavior = False
        Me.TriggerListView.View = System.Windows.Forms.View.Details
        '
        'NumberColumnHeader
        '
        Me.NumberColumnHeader.Text = "No."
        Me.NumberColumnHeader.Width = 40
        '
        'RangeColumnHeader
        '
        Me.RangeColumnHeader.Text = "Cells"
        Me.RangeColumnHeader.Width = 170
        '
        'FlowLayoutPanel3
        '
        Me.FlowLayoutPanel3.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.FlowLayoutPanel3.AutoSize = True
        Me.FlowLayoutPanel3.Controls.Add(Me.AddTriggerButton)
        Me.FlowLayoutPanel3.Controls.Add(Me.DeleteTriggerButton)
        Me.FlowLayoutPanel3.Controls.Add(Me.EditTriggerButton)
        Me.FlowLayoutPanel3.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel3.Location = New System.Drawing.Point(239, 3)
        Me.FlowLayoutPanel3.Name = "FlowLayoutPanel3"
        Me.FlowLayoutPanel3.Size = New System.Drawing.Size(65, 84)
        Me.FlowLayoutPanel3.TabIndex = 3
        '
        'AddTriggerButton
        '
        Me.AddTriggerButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.AddTriggerButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AddTriggerButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.AddTriggerButton.Location = New System.Drawing.Point(3, 0)
        Me.AddTriggerButton.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.AddTriggerButton.Name = "AddTriggerButton"
        Me.AddTriggerButton.Size = New System.Drawing.Size(59, 23)
        Me.AddTriggerButton.TabIndex = 3
        Me.AddTriggerButton.Text = "Add"
        Me.AddTriggerButton.UseVisualStyleBackColor = True
        '
        'DeleteTriggerButton
        '
        Me.DeleteTriggerButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.DeleteTriggerButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.DeleteTriggerButton.Location = New System.Drawing.Point(3, 29)
        Me.DeleteTriggerButton.Name = "DeleteTriggerButton"
        Me.DeleteTriggerButton.Size = New System.Drawing.Size(59, 23)
        Me.DeleteTriggerButton.TabIndex = 4
        Me.DeleteTriggerButton.Text = "Remove"
        Me.DeleteTriggerButton.UseVisualStyleBackColor = True
        '
        'EditTriggerButton
        '
        Me.EditTriggerButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.EditTriggerButton.Location = New System.Drawing.Point(3, 58)
        Me.EditTriggerButton.Name = "EditTriggerButton"
        Me.EditTriggerButton.Size = New System.Drawing.Size(59, 23)
        Me.EditTriggerButton.TabIndex = 6
        Me.EditTriggerButton.Text = "Edit"
        Me.EditTriggerButton.UseVisualStyleBackColor = True
        '
        'OptionsInsideBottomPanel
        '
        Me.OptionsInsideBottomPanel.Controls.Add(Me.Cancel_Button)
        Me.OptionsInsideBottomPanel.Controls.Add(Me.OKButton)
        Me.OptionsInsideBottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.OptionsInsideBottomPanel.Location = New System.Drawing.Point(5, 329)
        Me.OptionsInsideBottomPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.OptionsInsideBottomPanel.Name = "OptionsInsideBottomPanel"
        Me.OptionsInsideBottomPanel.Size = New System.Drawing.Size(368, 32)
        Me.OptionsInsideBottomPanel.TabIndex = 0
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Cancel_Button.Location = New System.Drawing.Point(292, 7)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 9
        Me.Cancel_Button.Text = "&Cancel"
        Me.Cancel_Button.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.OKButton.Location = New System.Drawing.Point(211, 7)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 23)
        Me.OKButton.TabIndex = 8
        Me.OKButton.Text = "&OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'ZeroSuppression
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoSize = True
        Me.Controls.Add(Me.OptionsOutsidePanel)
        Me.Name = "ZeroSuppression"
        Me.Size = New System.Drawing.Size(378, 366)
        Me.OptionsOutsidePanel.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.FlowLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.FlowLayoutPanel3.ResumeLayout(False)
        Me.OptionsInsideBottomPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents OptionsOutsidePanel As System.Windows.Forms.Panel
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents FlowLayoutPanel4 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ZeroSuppressionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OptionsInsideBottomPanel As System.Windows.Forms.Panel
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents WorkbookRefreshCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TriggerCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents TriggerListView As System.Windows.Forms.ListView
    Friend WithEvents NumberColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents RangeColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents FlowLayoutPanel3 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents AddTriggerButton As System.Windows.Forms.Button
    Friend WithEvents DeleteTriggerButton As System.Windows.Forms.Button
    Friend WithEvents EditTriggerButton As System.Windows.Forms.Button
    Friend WithEvents RefEditButtonControl1 As Fenmetia.Insight.RefEditButtonControl
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents AvoidZeroSuppressionRefEditButton As Fenmetia.Insight.RefEditButtonControl
    Friend WithEvents ExcludeRangeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
End Class
End Namespace
