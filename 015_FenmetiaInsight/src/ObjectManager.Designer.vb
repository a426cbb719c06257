Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ObjectManager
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ObjectManager))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.CloseButton = New System.Windows.Forms.Button
        Me.NameInfoCollectionDataGridView = New System.Windows.Forms.DataGridView
        Me.SourceObjectDescDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.AddressDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.NameInfoCollectionBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.EditButton = New System.Windows.Forms.Button
        Me.DeleteButton = New System.Windows.Forms.Button
        Me.FilterButton = New System.Windows.Forms.Button
        Me.FilterContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AllItems = New System.Windows.Forms.ToolStripMenuItem
        Me.AllLists = New System.Windows.Forms.ToolStripMenuItem
        Me.AllTables = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.AllErrors = New System.Windows.Forms.ToolStripMenuItem
        Me.AddButton = New System.Windows.Forms.Button
        Me.AddContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.InsertListIntoCellToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InsertListAsColumnToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InsertListAsRowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PivotSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.InsertPivotTableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InsertTabularPivotTableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InsertTableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InsertVisualisationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NameInfoContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.RenameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ResetButton = New System.Windows.Forms.Button
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.WarningPanel = New System.Windows.Forms.Panel
        Me.WarningTableLayoutPanel = New System.Windows.Forms.TableLayoutPanel
        Me.MigrateButton = New System.Windows.Forms.Button
        Me.WarningLinkLabel = New System.Windows.Forms.LinkLabel
        Me.WarningTitleLabel = New System.Windows.Forms.Label
        Me.EditContextStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EditList = New System.Windows.Forms.ToolStripMenuItem
        Me.ChooseColumns = New System.Windows.Forms.ToolStripMenuItem
        Me.EditOption = New System.Windows.Forms.ToolStripMenuItem
        Me.WarningToolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.NameInfoCollectionDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NameInfoCollectionBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FilterContextMenuStrip.SuspendLayout()
        Me.AddContextMenuStrip.SuspendLayout()
        Me.NameInfoContextMenuStrip.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.WarningPanel.SuspendLayout()
        Me.WarningTableLayoutPanel.SuspendLayout()
        Me.EditContextStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'CloseButton
        '
        resources.ApplyResources(Me.CloseButton, "CloseButton")
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'NameInfoCollectionDataGridView
        '
        Me.NameInfoCollectionDataGridView.AllowUserToAddRows = False
        Me.NameInfoCollectionDataGridView.AllowUserToDeleteRows = False
        Me.NameInfoCollectionDataGridView.AllowUserToResizeRows = False
        Me.NameInfoCollectionDataGridView.AutoGenerateColumns = False
        Me.NameInfoCollectionDataGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.NameInfoCollectionDataGridView.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.NameInfoCollectionDataGridView.BackgroundColor = System.Drawing.SystemColors.Window
        Me.NameInfoCollectionDataGridView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.NameInfoCollectionDataGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.NameInfoCollectionDataGridView.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.NameInfoCollectionDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.NameInfoCollectionDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.NameInfoCollectionDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.SourceObjectDescDataGridViewTextBoxColumn, Me.AddressDataGridViewTextBoxColumn})
        Me.TableLayoutPanel1.SetColumnSpan(Me.NameInfoCollectionDataGridView, 5)
        Me.NameInfoCollectionDataGridView.DataSource = Me.NameInfoCollectionBindingSource
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.Padding = New System.Windows.Forms.Padding(2)
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.NameInfoCollectionDataGridView.DefaultCellStyle = DataGridViewCellStyle2
        resources.ApplyResources(Me.NameInfoCollectionDataGridView, "NameInfoCollectionDataGridView")
        Me.NameInfoCollectionDataGridView.MultiSelect = False
        Me.NameInfoCollectionDataGridView.Name = "NameInfoCollectionDataGridView"
        Me.NameInfoCollectionDataGridView.ReadOnly = True
        Me.NameInfoCollectionDataGridView.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.NameInfoCollectionDataGridView.RowHeadersVisible = False
        Me.NameInfoCollectionDataGridView.RowTemplate.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(2)
        Me.NameInfoCollectionDataGridView.RowTemplate.Height = 24
        Me.NameInfoCollectionDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'SourceObjectDescDataGridViewTextBoxColumn
        '
        Me.SourceObjectDescDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.SourceObjectDescDataGridViewTextBoxColumn.DataPropertyName = "UserDefinedName"
        resources.ApplyResources(Me.SourceObjectDescDataGridViewTextBoxColumn, "SourceObjectDescDataGridViewTextBoxColumn")
        Me.SourceObjectDescDataGridViewTextBoxColumn.Name = "SourceObjectDescDataGridViewTextBoxColumn"
        Me.SourceObjectDescDataGridViewTextBoxColumn.ReadOnly = True
        Me.SourceObjectDescDataGridViewTextBoxColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'AddressDataGridViewTextBoxColumn
        '
        Me.AddressDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.AddressDataGridViewTextBoxColumn.DataPropertyName = "Address"
        resources.ApplyResources(Me.AddressDataGridViewTextBoxColumn, "AddressDataGridViewTextBoxColumn")
        Me.AddressDataGridViewTextBoxColumn.Name = "AddressDataGridViewTextBoxColumn"
        Me.AddressDataGridViewTextBoxColumn.ReadOnly = True
        Me.AddressDataGridViewTextBoxColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'NameInfoCollectionBindingSource
        '
        Me.NameInfoCollectionBindingSource.DataSource = GetType(Fenmetia.Insight.Configuration.NameInfoCollection)
        '
        'EditButton
        '
        resources.ApplyResources(Me.EditButton, "EditButton")
        Me.EditButton.Image = My.Resources.Resources.DownArrow
        Me.EditButton.Name = "EditButton"
        Me.EditButton.UseVisualStyleBackColor = True
        '
        'DeleteButton
        '
        resources.ApplyResources(Me.DeleteButton, "DeleteButton")
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'FilterButton
        '
        resources.ApplyResources(Me.FilterButton, "FilterButton")
        Me.FilterButton.Image = My.Resources.Resources.DownArrow
        Me.FilterButton.Name = "FilterButton"
        Me.FilterButton.UseVisualStyleBackColor = True
        '
        'FilterContextMenuStrip
        '
        Me.FilterContextMenuStrip.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.FilterContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AllItems, Me.AllLists, Me.AllTables, Me.ToolStripSeparator1, Me.AllErrors})
        Me.FilterContextMenuStrip.Name = "FilterContextMenuStrip"
        resources.ApplyResources(Me.FilterContextMenuStrip, "FilterContextMenuStrip")
        '
        'AllItems
        '
        Me.AllItems.Checked = True
        Me.AllItems.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AllItems.Name = "AllItems"
        resources.ApplyResources(Me.AllItems, "AllItems")
        '
        'AllLists
        '
        Me.AllLists.Name = "AllLists"
        resources.ApplyResources(Me.AllLists, "AllLists")
        '
        'AllTables
        '
        Me.AllTables.Name = "AllTables"
        resources.ApplyResources(Me.AllTables, "AllTables")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'AllErrors
        '
        Me.AllErrors.Name = "AllErrors"
        resources.ApplyResources(Me.AllErrors, "AllErrors")
        '
        'AddButton
        '
        resources.ApplyResources(Me.AddButton, "AddButton")
        Me.AddButton.Image = My.Resources.Resources.DownArrow
        Me.AddButton.Name = "AddButton"
        Me.AddButton.UseVisualStyleBackColor = True
        '
        'AddContextMenuStrip
        '
        Me.AddContextMenuStrip.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.AddContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertListIntoCellToolStripMenuItem, Me.InsertListAsColumnToolStripMenuItem, Me.InsertListAsRowToolStripMenuItem, Me.PivotSeparator1, Me.InsertPivotTableToolStripMenuItem, Me.InsertTabularPivotTableToolStripMenuItem, Me.InsertTableToolStripMenuItem, Me.InsertVisualisationToolStripMenuItem})
        Me.AddContextMenuStrip.Name = "AddContextMenuStrip"
        resources.ApplyResources(Me.AddContextMenuStrip, "AddContextMenuStrip")
        '
        'InsertListIntoCellToolStripMenuItem
        '
        Me.InsertListIntoCellToolStripMenuItem.Name = "InsertListIntoCellToolStripMenuItem"
        resources.ApplyResources(Me.InsertListIntoCellToolStripMenuItem, "InsertListIntoCellToolStripMenuItem")
        Me.InsertListIntoCellToolStripMenuItem.Tag = "Cell"
        '
        'InsertListAsColumnToolStripMenuItem
        '
        Me.InsertListAsColumnToolStripMenuItem.Name = "InsertListAsColumnToolStripMenuItem"
        resources.ApplyResources(Me.InsertListAsColumnToolStripMenuItem, "InsertListAsColumnToolStripMenuItem")
        Me.InsertListAsColumnToolStripMenuItem.Tag = "Column"
        '
        'InsertListAsRowToolStripMenuItem
        '
        Me.InsertListAsRowToolStripMenuItem.Name = "InsertListAsRowToolStripMenuItem"
        resources.ApplyResources(Me.InsertListAsRowToolStripMenuItem, "InsertListAsRowToolStripMenuItem")
        Me.InsertListAsRowToolStripMenuItem.Tag = "Row"
        '
        'PivotSeparator1
        '
        Me.PivotSeparator1.Name = "PivotSeparator1"
        resources.ApplyResources(Me.PivotSeparator1, "PivotSeparator1")
        '
        'InsertPivotTableToolStripMenuItem
        '
        Me.InsertPivotTableToolStripMenuItem.Name = "InsertPivotTableToolStripMenuItem"
        resources.ApplyResources(Me.InsertPivotTableToolStripMenuItem, "InsertPivotTableToolStripMenuItem")
        Me.InsertPivotTableToolStripMenuItem.Tag = "Pivot"
        '
        'InsertTabularPivotTableToolStripMenuItem
        '
        Me.InsertTabularPivotTableToolStripMenuItem.Name = "InsertTabularPivotTableToolStripMenuItem"
        resources.ApplyResources(Me.InsertTabularPivotTableToolStripMenuItem, "InsertTabularPivotTableToolStripMenuItem")
        Me.InsertTabularPivotTableToolStripMenuItem.Tag = "TabularPivot"
        '
        'InsertTableToolStripMenuItem
        '
        Me.InsertTableToolStripMenuItem.Name = "InsertTableToolStripMenuItem"
        resources.ApplyResources(Me.InsertTableToolStripMenuItem, "InsertTableToolStripMenuItem")
        Me.InsertTableToolStripMenuItem.Tag = "Table"
        '
        'InsertVisualisationToolStripMenuItem
        '
        Me.InsertVisualisationToolStripMenuItem.Name = "InsertVisualisationToolStripMenuItem"
        resources.ApplyResources(Me.InsertVisualisationToolStripMenuItem, "InsertVisualisationToolStripMenuItem")
        Me.InsertVisualisationToolStripMenuItem.Tag = "Visualisation"
        '
        'NameInfoContextMenuStrip
        '
        Me.NameInfoContextMenuStrip.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.NameInfoContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RenameToolStripMenuItem})
        Me.NameInfoContextMenuStrip.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.NameInfoContextMenuStrip, "NameInfoContextMenuStrip")
        '
        'RenameToolStripMenuItem
        '
        Me.RenameToolStripMenuItem.Name = "RenameToolStripMenuItem"
        resources.ApplyResources(Me.RenameToolStripMenuItem, "RenameToolStripMenuItem")
        '
        'ResetButton
        '
        resources.ApplyResources(Me.ResetButton, "ResetButton")
        Me.ResetButton.Name = "ResetButton"
        Me.ResetButton.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.AddButton, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.EditButton, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.FilterButton, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ResetButton, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.DeleteButton, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.CloseButton, 4, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.NameInfoCollectionDataGridView, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.WarningPanel, 0, 1)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'WarningPanel
        '
        resources.ApplyResources(Me.WarningPanel, "WarningPanel")
        Me.WarningPanel.BackColor = System.Drawing.Color.Transparent
        Me.WarningPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TableLayoutPanel1.SetColumnSpan(Me.WarningPanel, 5)
        Me.WarningPanel.Controls.Add(Me.WarningTableLayoutPanel)
        Me.WarningPanel.Name = "WarningPanel"
        '
        'WarningTableLayoutPanel
        '
        resources.ApplyResources(Me.WarningTableLayoutPanel, "WarningTableLayoutPanel")
        Me.WarningTableLayoutPanel.BackColor = System.Drawing.Color.PapayaWhip
        Me.WarningTableLayoutPanel.Controls.Add(Me.MigrateButton, 2, 0)
        Me.WarningTableLayoutPanel.Controls.Add(Me.WarningLinkLabel, 1, 0)
        Me.WarningTableLayoutPanel.Controls.Add(Me.WarningTitleLabel, 0, 0)
        Me.WarningTableLayoutPanel.Name = "WarningTableLayoutPanel"
        '
        'MigrateButton
        '
        resources.ApplyResources(Me.MigrateButton, "MigrateButton")
        Me.MigrateButton.Name = "MigrateButton"
        Me.MigrateButton.UseVisualStyleBackColor = True
        '
        'WarningLinkLabel
        '
        resources.ApplyResources(Me.WarningLinkLabel, "WarningLinkLabel")
        Me.WarningLinkLabel.LinkColor = System.Drawing.Color.Black
        Me.WarningLinkLabel.Name = "WarningLinkLabel"
        Me.WarningLinkLabel.TabStop = True
        Me.WarningToolTip.SetToolTip(Me.WarningLinkLabel, resources.GetString("WarningLinkLabel.ToolTip"))
        '
        'WarningTitleLabel
        '
        resources.ApplyResources(Me.WarningTitleLabel, "WarningTitleLabel")
        Me.WarningTitleLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.WarningTitleLabel.Name = "WarningTitleLabel"
        '
        'EditContextStrip
        '
        Me.EditContextStrip.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.EditContextStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditList, Me.ChooseColumns, Me.EditOption})
        Me.EditContextStrip.Name = "Edit"
        resources.ApplyResources(Me.EditContextStrip, "EditContextStrip")
        '
        'EditList
        '
        Me.EditList.Name = "EditList"
        resources.ApplyResources(Me.EditList, "EditList")
        '
        'ChooseColumns
        '
        Me.ChooseColumns.Name = "ChooseColumns"
        resources.ApplyResources(Me.ChooseColumns, "ChooseColumns")
        '
        'EditOption
        '
        Me.EditOption.Name = "EditOption"
        resources.ApplyResources(Me.EditOption, "EditOption")
        '
        'ObjectManager
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ObjectManager"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        CType(Me.NameInfoCollectionDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NameInfoCollectionBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FilterContextMenuStrip.ResumeLayout(False)
        Me.AddContextMenuStrip.ResumeLayout(False)
        Me.NameInfoContextMenuStrip.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.WarningPanel.ResumeLayout(False)
        Me.WarningPanel.PerformLayout()
        Me.WarningTableLayoutPanel.ResumeLayout(False)
        Me.WarningTableLayoutPanel.PerformLayout()
        Me.EditContextStrip.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents NameInfoCollectionBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents NameInfoCollectionDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents NameNameDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EditButton As System.Windows.Forms.Button
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents FilterButton As System.Windows.Forms.Button
    Friend WithEvents FilterContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AllItems As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AllLists As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AllTables As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AllErrors As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddButton As System.Windows.Forms.Button
    Friend WithEvents AddContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents InsertListAsColumnToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertListAsRowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertListIntoCellToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertTableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertVisualisationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NameInfoContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents RenameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ResetButton As System.Windows.Forms.Button
    Friend WithEvents InsertPivotTableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertTabularPivotTableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PivotSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SourceObjectDescDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AddressDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents EditContextStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EditList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditOption As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChooseColumns As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WarningPanel As System.Windows.Forms.Panel
    Friend WithEvents WarningTitleLabel As System.Windows.Forms.Label
    Friend WithEvents WarningLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents WarningToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents MigrateButton As System.Windows.Forms.Button
    Friend WithEvents WarningTableLayoutPanel As System.Windows.Forms.TableLayoutPanel
End Class
End Namespace
