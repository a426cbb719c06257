Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExceptionsView
    Inherits ExtendedUserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.FilterButton = New System.Windows.Forms.Button()
        Me.ExceptionsDataGridView = New System.Windows.Forms.DataGridView()
        Me.ErrorDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FilterContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowErrorsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowQueryLogsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowConfigurationLogsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowSystemLogsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowVerboseLogsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.AutoScrollToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ShowErrorDetailsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToClipboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MessageTextBox = New System.Windows.Forms.TextBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.ExceptionsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FilterContextMenu.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.Controls.Add(Me.CancelButton)
        Me.FlowLayoutPanel1.Controls.Add(Me.FilterButton)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 451)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(640, 29)
        Me.FlowLayoutPanel1.TabIndex = 10
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.CancelButton.AutoSize = True
        Me.CancelButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.CancelButton.Location = New System.Drawing.Point(562, 3)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 3
        Me.CancelButton.Text = "Close"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'FilterButton
        '
        Me.FilterButton.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.FilterButton.AutoSize = True
        Me.FilterButton.Image = My.Resources.Resources.arrowDOWN
        Me.FilterButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.FilterButton.Location = New System.Drawing.Point(481, 3)
        Me.FilterButton.Name = "FilterButton"
        Me.FilterButton.Size = New System.Drawing.Size(75, 23)
        Me.FilterButton.TabIndex = 3
        Me.FilterButton.Text = "Options"
        Me.FilterButton.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.FilterButton.UseVisualStyleBackColor = True
        '
        'ExceptionsDataGridView
        '
        Me.ExceptionsDataGridView.AllowUserToAddRows = False
        Me.ExceptionsDataGridView.AllowUserToDeleteRows = False
        Me.ExceptionsDataGridView.AllowUserToResizeRows = False
        Me.ExceptionsDataGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.ExceptionsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ExceptionsDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ErrorDescription})
        Me.ExceptionsDataGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ExceptionsDataGridView.Location = New System.Drawing.Point(0, 0)
        Me.ExceptionsDataGridView.MultiSelect = False
        Me.ExceptionsDataGridView.Name = "ExceptionsDataGridView"
        Me.ExceptionsDataGridView.RowHeadersVisible = False
        Me.ExceptionsDataGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.ExceptionsDataGridView.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.ExceptionsDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ExceptionsDataGridView.ShowCellToolTips = False
        Me.ExceptionsDataGridView.Size = New System.Drawing.Size(633, 315)
        Me.ExceptionsDataGridView.TabIndex = 13
        '
        'ErrorDescription
        '
        Me.ErrorDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ErrorDescription.DataPropertyName = "Message"
        Me.ErrorDescription.HeaderText = "Event Log"
        Me.ErrorDescription.Name = "ErrorDescription"
        Me.ErrorDescription.ReadOnly = True
        '
        'FilterContextMenu
        '
        Me.FilterContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowErrorsToolStripMenuItem, Me.ShowQueryLogsToolStripMenuItem, Me.ShowConfigurationLogsToolStripMenuItem, Me.ShowSystemLogsToolStripMenuItem, Me.ShowVerboseLogsToolStripMenuItem, Me.ToolStripSeparator1, Me.AutoScrollToolStripMenuItem, Me.ToolStripSeparator2, Me.ShowErrorDetailsToolStripMenuItem, Me.CopyToClipboardToolStripMenuItem})
        Me.FilterContextMenu.Name = "FilterContextMenu"
        Me.FilterContextMenu.Size = New System.Drawing.Size(209, 192)
        '
        'ShowErrorsToolStripMenuItem
        '
        Me.ShowErrorsToolStripMenuItem.CheckOnClick = True
        Me.ShowErrorsToolStripMenuItem.Name = "ShowErrorsToolStripMenuItem"
        Me.ShowErrorsToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ShowErrorsToolStripMenuItem.Text = "Show Errors"
        '
        'ShowQueryLogsToolStripMenuItem
        '
        Me.ShowQueryLogsToolStripMenuItem.Checked = True
        Me.ShowQueryLogsToolStripMenuItem.CheckOnClick = True
        Me.ShowQueryLogsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShowQueryLogsToolStripMenuItem.Name = "ShowQueryLogsToolStripMenuItem"
        Me.ShowQueryLogsToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ShowQueryLogsToolStripMenuItem.Text = "Show Query Logs"
        '
        'ShowConfigurationLogsToolStripMenuItem
        '
        Me.ShowConfigurationLogsToolStripMenuItem.CheckOnClick = True
        Me.ShowConfigurationLogsToolStripMenuItem.Name = "ShowConfigurationLogsToolStripMenuItem"
        Me.ShowConfigurationLogsToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ShowConfigurationLogsToolStripMenuItem.Text = "Show Configuration Logs"
        '
        'ShowSystemLogsToolStripMenuItem
        '
        Me.ShowSystemLogsToolStripMenuItem.CheckOnClick = True
        Me.ShowSystemLogsToolStripMenuItem.Name = "ShowSystemLogsToolStripMenuItem"
        Me.ShowSystemLogsToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ShowSystemLogsToolStripMenuItem.Text = "Show System Logs"
        '
        'ShowVerboseLogsToolStripMenuItem
        '
        Me.ShowVerboseLogsToolStripMenuItem.CheckOnClick = True
        Me.ShowVerboseLogsToolStripMenuItem.Name = "ShowVerboseLogsToolStripMenuItem"
        Me.ShowVerboseLogsToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ShowVerboseLogsToolStripMenuItem.Text = "Show Verbose Logs"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(205, 6)
        '
        'AutoScrollToolStripMenuItem
        '
        Me.AutoScrollToolStripMenuItem.Checked = True
        Me.AutoScrollToolStripMenuItem.CheckOnClick = True
        Me.AutoScrollToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AutoScrollToolStripMenuItem.Name = "AutoScrollToolStripMenuItem"
        Me.AutoScrollToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.AutoScrollToolStripMenuItem.Text = "Auto Scroll"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(205, 6)
        '
        'ShowErrorDetailsToolStripMenuItem
        '
        Me.ShowErrorDetailsToolStripMenuItem.Name = "ShowErrorDetailsToolStripMenuItem"
        Me.ShowErrorDetailsToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ShowErrorDetailsToolStripMenuItem.Text = "Show Error Details"
        '
        'CopyToClipboardToolStripMenuItem
        '
        Me.CopyToClipboardToolStripMenuItem.Name = "CopyToClipboardToolStripMenuItem"
        Me.CopyToClipboardToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.CopyToClipboardToolStripMenuItem.Text = "Copy To Clipboard"
        '
        'MessageTextBox
        '
        Me.MessageTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MessageTextBox.Location = New System.Drawing.Point(0, 0)
        Me.MessageTextBox.Multiline = True
        Me.MessageTextBox.Name = "MessageTextBox"
        Me.MessageTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.MessageTextBox.Size = New System.Drawing.Size(633, 123)
        Me.MessageTextBox.TabIndex = 14
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(4, 6)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ExceptionsDataGridView)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.MessageTextBox)
        Me.SplitContainer1.Size = New System.Drawing.Size(633, 442)
        Me.SplitContainer1.SplitterDistance = 315
        Me.SplitContainer1.TabIndex = 15
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "Message"
        Me.DataGridViewTextBoxColumn1.HeaderText = "Description"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'ExceptionsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Name = "ExceptionsView"
        Me.Size = New System.Drawing.Size(640, 480)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        CType(Me.ExceptionsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FilterContextMenu.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ExceptionsDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents FilterButton As System.Windows.Forms.Button
    Friend WithEvents FilterContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShowErrorsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowQueryLogsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MessageTextBox As TextBox
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents ShowConfigurationLogsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowSystemLogsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowVerboseLogsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AutoScrollToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ShowErrorDetailsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyToClipboardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ErrorDescription As DataGridViewTextBoxColumn
End Class
End Namespace
