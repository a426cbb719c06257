<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IndexMaintenance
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
        Me.ConnectionsComboBox = New System.Windows.Forms.ComboBox()
        Me.ConnectionsBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.IndicesLabel = New System.Windows.Forms.Label()
        Me.KeyValuesGridView = New System.Windows.Forms.DataGridView()
        Me.ItemGridView_KEYVALUE = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ItemGridView_Title = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.KeyValuesBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.KeyValuesLabel = New System.Windows.Forms.Label()
        Me.KeyFormulasGridView = New System.Windows.Forms.DataGridView()
        Me.FormulaActionColumn = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.FormulaActionCollectionBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.CompareString = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.KeyFormulaBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ResultButton = New System.Windows.Forms.Button()
        Me.RebuildButton = New System.Windows.Forms.Button()
        Me.NewInstructionButton = New System.Windows.Forms.Button()
        Me.DeleteInstructionButton = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.RebuildProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ProgressStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ResultGridView = New System.Windows.Forms.DataGridView()
        Me.NOMINALDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TITLEDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.M_NOMINALBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.KeyGridView = New System.Windows.Forms.DataGridView()
        Me.KEYNAME = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Title = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.KeyBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.OneToOneCheckbox = New System.Windows.Forms.CheckBox()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.UpInstructionButton = New System.Windows.Forms.Button()
        Me.DownInstructionButton = New System.Windows.Forms.Button()
        Me.ResultsLabel = New System.Windows.Forms.Label()
        Me.RefreshLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.X_KEYBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.ResultPanel = New System.Windows.Forms.Panel()
        Me.RebuildAllButton = New System.Windows.Forms.Button()
        Me.KeyBindingSource.DataSource = GetType(XKey)
        Me.KeyValuesBindingSource.DataSource = GetType(DKeyValue)
        Me.KeyFormulaBindingSource.DataSource = GetType(XKeyFormula)
        CType(Me.ConnectionsBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KeyValuesGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KeyValuesBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KeyFormulasGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FormulaActionCollectionBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KeyFormulaBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.ResultGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.M_NOMINALBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KeyGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KeyBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.X_KEYBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ResultPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ConnectionsComboBox
        '
        Me.ConnectionsComboBox.DataSource = Me.ConnectionsBindingSource
        Me.ConnectionsComboBox.DisplayMember = "Description"
        Me.ConnectionsComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ConnectionsComboBox.FormattingEnabled = True
        Me.ConnectionsComboBox.Location = New System.Drawing.Point(85, 13)
        Me.ConnectionsComboBox.Name = "ConnectionsComboBox"
        Me.ConnectionsComboBox.Size = New System.Drawing.Size(177, 21)
        Me.ConnectionsComboBox.TabIndex = 5
        Me.ConnectionsComboBox.ValueMember = "ConnectionNo"
        '
        'ConnectionsBindingSource
        '
        Me.ConnectionsBindingSource.Sort = ""
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Connection"
        '
        'IndicesLabel
        '
        Me.IndicesLabel.AutoSize = True
        Me.IndicesLabel.Location = New System.Drawing.Point(9, 44)
        Me.IndicesLabel.Name = "IndicesLabel"
        Me.IndicesLabel.Size = New System.Drawing.Size(33, 13)
        Me.IndicesLabel.TabIndex = 2
        Me.IndicesLabel.Text = "Index"
        '
        'KeyValuesGridView
        '
        Me.KeyValuesGridView.AllowUserToAddRows = False
        Me.KeyValuesGridView.AllowUserToDeleteRows = False
        Me.KeyValuesGridView.AllowUserToResizeColumns = False
        Me.KeyValuesGridView.AllowUserToResizeRows = False
        Me.KeyValuesGridView.AutoGenerateColumns = False
        Me.KeyValuesGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.KeyValuesGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical
        Me.KeyValuesGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.KeyValuesGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ItemGridView_KEYVALUE, Me.ItemGridView_Title})
        Me.KeyValuesGridView.DataSource = Me.KeyValuesBindingSource
        Me.KeyValuesGridView.Location = New System.Drawing.Point(274, 64)
        Me.KeyValuesGridView.MultiSelect = False
        Me.KeyValuesGridView.Name = "KeyValuesGridView"
        Me.KeyValuesGridView.ReadOnly = True
        Me.KeyValuesGridView.RowHeadersVisible = False
        Me.KeyValuesGridView.RowTemplate.Height = 24
        Me.KeyValuesGridView.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.KeyValuesGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.KeyValuesGridView.Size = New System.Drawing.Size(250, 150)
        Me.KeyValuesGridView.TabIndex = 7
        '
        'ItemGridView_KEYVALUE
        '
        Me.ItemGridView_KEYVALUE.DataPropertyName = "KEYVALUE"
        Me.ItemGridView_KEYVALUE.HeaderText = "Item"
        Me.ItemGridView_KEYVALUE.Name = "ItemGridView_KEYVALUE"
        Me.ItemGridView_KEYVALUE.ReadOnly = True
        Me.ItemGridView_KEYVALUE.Width = 52
        '
        'ItemGridView_Title
        '
        Me.ItemGridView_Title.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ItemGridView_Title.DataPropertyName = "TITLE"
        Me.ItemGridView_Title.HeaderText = "Title"
        Me.ItemGridView_Title.Name = "ItemGridView_Title"
        Me.ItemGridView_Title.ReadOnly = True
        '
        'KeyValuesBindingSource
        '
        Me.KeyValuesBindingSource.AllowNew = False
        '
        'KeyValuesLabel
        '
        Me.KeyValuesLabel.AutoSize = True
        Me.KeyValuesLabel.Location = New System.Drawing.Point(271, 44)
        Me.KeyValuesLabel.Name = "KeyValuesLabel"
        Me.KeyValuesLabel.Size = New System.Drawing.Size(32, 13)
        Me.KeyValuesLabel.TabIndex = 5
        Me.KeyValuesLabel.Text = "Items"
        '
        'KeyFormulasGridView
        '
        Me.KeyFormulasGridView.AllowUserToAddRows = False
        Me.KeyFormulasGridView.AllowUserToDeleteRows = False
        Me.KeyFormulasGridView.AllowUserToResizeColumns = False
        Me.KeyFormulasGridView.AllowUserToResizeRows = False
        Me.KeyFormulasGridView.AutoGenerateColumns = False
        Me.KeyFormulasGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.KeyFormulasGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.KeyFormulasGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.KeyFormulasGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FormulaActionColumn, Me.CompareString})
        Me.KeyFormulasGridView.DataSource = Me.KeyFormulaBindingSource
        Me.KeyFormulasGridView.Location = New System.Drawing.Point(276, 240)
        Me.KeyFormulasGridView.MultiSelect = False
        Me.KeyFormulasGridView.Name = "KeyFormulasGridView"
        Me.KeyFormulasGridView.RowHeadersVisible = False
        Me.KeyFormulasGridView.RowHeadersWidth = 40
        Me.KeyFormulasGridView.RowTemplate.Height = 24
        Me.KeyFormulasGridView.Size = New System.Drawing.Size(250, 151)
        Me.KeyFormulasGridView.TabIndex = 9
        '
        'FormulaActionColumn
        '
        Me.FormulaActionColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.FormulaActionColumn.DataPropertyName = "FORMULAACTION"
        Me.FormulaActionColumn.DataSource = Me.FormulaActionCollectionBindingSource
        Me.FormulaActionColumn.HeaderText = "Action"
        Me.FormulaActionColumn.Name = "FormulaActionColumn"
        Me.FormulaActionColumn.Width = 85
        '
        'FormulaActionCollectionBindingSource
        '
        Me.FormulaActionCollectionBindingSource.Sort = ""
        '
        'CompareString
        '
        Me.CompareString.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CompareString.DataPropertyName = "COMPARESTRING"
        Me.CompareString.HeaderText = "Compare"
        Me.CompareString.Name = "CompareString"
        Me.CompareString.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'KeyFormulaBindingSource
        '
        Me.KeyFormulaBindingSource.Sort = ""
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(273, 221)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(75, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Instruction List"
        '
        'ResultButton
        '
        Me.ResultButton.Location = New System.Drawing.Point(532, 122)
        Me.ResultButton.Name = "ResultButton"
        Me.ResultButton.Size = New System.Drawing.Size(75, 23)
        Me.ResultButton.TabIndex = 11
        Me.ResultButton.Text = "Results &>>"
        Me.ResultButton.UseVisualStyleBackColor = True
        '
        'RebuildButton
        '
        Me.RebuildButton.Location = New System.Drawing.Point(532, 64)
        Me.RebuildButton.Name = "RebuildButton"
        Me.RebuildButton.Size = New System.Drawing.Size(75, 23)
        Me.RebuildButton.TabIndex = 10
        Me.RebuildButton.Text = "Re&build"
        Me.RebuildButton.UseVisualStyleBackColor = True
        '
        'NewInstructionButton
        '
        Me.NewInstructionButton.Location = New System.Drawing.Point(533, 240)
        Me.NewInstructionButton.Name = "NewInstructionButton"
        Me.NewInstructionButton.Size = New System.Drawing.Size(75, 23)
        Me.NewInstructionButton.TabIndex = 13
        Me.NewInstructionButton.Text = "&Add"
        Me.NewInstructionButton.UseVisualStyleBackColor = True
        '
        'DeleteInstructionButton
        '
        Me.DeleteInstructionButton.Location = New System.Drawing.Point(533, 269)
        Me.DeleteInstructionButton.Name = "DeleteInstructionButton"
        Me.DeleteInstructionButton.Size = New System.Drawing.Size(75, 23)
        Me.DeleteInstructionButton.TabIndex = 14
        Me.DeleteInstructionButton.Text = "&Remove"
        Me.DeleteInstructionButton.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.RebuildProgressBar, Me.ToolStripStatusLabel2, Me.ProgressStatusLabel})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 400)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(900, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 19
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(98, 17)
        Me.ToolStripStatusLabel1.Text = "Rebuild Progress:"
        '
        'RebuildProgressBar
        '
        Me.RebuildProgressBar.Name = "RebuildProgressBar"
        Me.RebuildProgressBar.Size = New System.Drawing.Size(100, 16)
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(16, 17)
        Me.ToolStripStatusLabel2.Text = "   "
        '
        'ProgressStatusLabel
        '
        Me.ProgressStatusLabel.Name = "ProgressStatusLabel"
        Me.ProgressStatusLabel.Size = New System.Drawing.Size(84, 17)
        Me.ProgressStatusLabel.Text = "Index: x Item: x"
        '
        'ResultGridView
        '
        Me.ResultGridView.AllowUserToAddRows = False
        Me.ResultGridView.AllowUserToDeleteRows = False
        Me.ResultGridView.AllowUserToResizeColumns = False
        Me.ResultGridView.AllowUserToResizeRows = False
        Me.ResultGridView.AutoGenerateColumns = False
        Me.ResultGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.ResultGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ResultGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.NOMINALDataGridViewTextBoxColumn, Me.TITLEDataGridViewTextBoxColumn})
        Me.ResultGridView.DataSource = Me.M_NOMINALBindingSource
        Me.ResultGridView.Location = New System.Drawing.Point(4, 62)
        Me.ResultGridView.Name = "ResultGridView"
        Me.ResultGridView.ReadOnly = True
        Me.ResultGridView.RowHeadersVisible = False
        Me.ResultGridView.RowTemplate.Height = 24
        Me.ResultGridView.Size = New System.Drawing.Size(266, 328)
        Me.ResultGridView.TabIndex = 1
        '
        'NOMINALDataGridViewTextBoxColumn
        '
        Me.NOMINALDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.NOMINALDataGridViewTextBoxColumn.FillWeight = 35.0!
        Me.NOMINALDataGridViewTextBoxColumn.HeaderText = "Results"
        Me.NOMINALDataGridViewTextBoxColumn.Name = "NOMINALDataGridViewTextBoxColumn"
        Me.NOMINALDataGridViewTextBoxColumn.ReadOnly = True
        '
        'TITLEDataGridViewTextBoxColumn
        '
        Me.TITLEDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.TITLEDataGridViewTextBoxColumn.DataPropertyName = "Title"
        Me.TITLEDataGridViewTextBoxColumn.FillWeight = 73.85786!
        Me.TITLEDataGridViewTextBoxColumn.HeaderText = "Title"
        Me.TITLEDataGridViewTextBoxColumn.Name = "TITLEDataGridViewTextBoxColumn"
        Me.TITLEDataGridViewTextBoxColumn.ReadOnly = True
        '
        'M_NOMINALBindingSource
        '
        Me.M_NOMINALBindingSource.DataMember = "M_NOMINAL"
        '
        'KeyGridView
        '
        Me.KeyGridView.AllowUserToAddRows = False
        Me.KeyGridView.AllowUserToDeleteRows = False
        Me.KeyGridView.AllowUserToResizeColumns = False
        Me.KeyGridView.AllowUserToResizeRows = False
        Me.KeyGridView.AutoGenerateColumns = False
        Me.KeyGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.KeyGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical
        Me.KeyGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.KeyGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.KEYNAME, Me.Title})
        Me.KeyGridView.DataSource = Me.KeyBindingSource
        Me.KeyGridView.Location = New System.Drawing.Point(12, 64)
        Me.KeyGridView.Name = "KeyGridView"
        Me.KeyGridView.ReadOnly = True
        Me.KeyGridView.RowHeadersVisible = False
        Me.KeyGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.KeyGridView.RowTemplate.Height = 24
        Me.KeyGridView.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.KeyGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.KeyGridView.Size = New System.Drawing.Size(250, 328)
        Me.KeyGridView.TabIndex = 4
        '
        'KEYNAME
        '
        Me.KEYNAME.DataPropertyName = "KeyName"
        Me.KEYNAME.HeaderText = "Index"
        Me.KEYNAME.Name = "KEYNAME"
        Me.KEYNAME.ReadOnly = True
        Me.KEYNAME.Width = 58
        '
        'Title
        '
        Me.Title.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Title.DataPropertyName = "Title"
        Me.Title.HeaderText = "Title"
        Me.Title.Name = "Title"
        Me.Title.ReadOnly = True
        '
        'OneToOneCheckbox
        '
        Me.OneToOneCheckbox.AutoSize = True
        Me.OneToOneCheckbox.Enabled = False
        Me.OneToOneCheckbox.Location = New System.Drawing.Point(445, 43)
        Me.OneToOneCheckbox.Name = "OneToOneCheckbox"
        Me.OneToOneCheckbox.Size = New System.Drawing.Size(81, 17)
        Me.OneToOneCheckbox.TabIndex = 6
        Me.OneToOneCheckbox.Text = "One to One"
        Me.OneToOneCheckbox.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.Location = New System.Drawing.Point(533, 368)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(75, 23)
        Me.CloseButton.TabIndex = 17
        Me.CloseButton.Text = "&Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'UpInstructionButton
        '
        Me.UpInstructionButton.Location = New System.Drawing.Point(533, 303)
        Me.UpInstructionButton.Name = "UpInstructionButton"
        Me.UpInstructionButton.Size = New System.Drawing.Size(75, 23)
        Me.UpInstructionButton.TabIndex = 15
        Me.UpInstructionButton.Text = "Move &Up"
        Me.UpInstructionButton.UseVisualStyleBackColor = True
        '
        'DownInstructionButton
        '
        Me.DownInstructionButton.Location = New System.Drawing.Point(533, 332)
        Me.DownInstructionButton.Name = "DownInstructionButton"
        Me.DownInstructionButton.Size = New System.Drawing.Size(75, 23)
        Me.DownInstructionButton.TabIndex = 16
        Me.DownInstructionButton.Text = "Move &Down"
        Me.DownInstructionButton.UseVisualStyleBackColor = True
        '
        'ResultsLabel
        '
        Me.ResultsLabel.AutoSize = True
        Me.ResultsLabel.Location = New System.Drawing.Point(3, 44)
        Me.ResultsLabel.Name = "ResultsLabel"
        Me.ResultsLabel.Size = New System.Drawing.Size(42, 13)
        Me.ResultsLabel.TabIndex = 0
        Me.ResultsLabel.Text = "Results"
        '
        'RefreshLinkLabel
        '
        Me.RefreshLinkLabel.Location = New System.Drawing.Point(200, 44)
        Me.RefreshLinkLabel.Name = "RefreshLinkLabel"
        Me.RefreshLinkLabel.Size = New System.Drawing.Size(62, 13)
        Me.RefreshLinkLabel.TabIndex = 3
        Me.RefreshLinkLabel.TabStop = True
        Me.RefreshLinkLabel.Text = "Refresh"
        Me.RefreshLinkLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'X_KEYBindingSource
        '
        Me.X_KEYBindingSource.DataMember = "X_KEY"
        '
        'ResultPanel
        '
        Me.ResultPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ResultPanel.Controls.Add(Me.ResultGridView)
        Me.ResultPanel.Controls.Add(Me.ResultsLabel)
        Me.ResultPanel.Location = New System.Drawing.Point(617, 0)
        Me.ResultPanel.Name = "ResultPanel"
        Me.ResultPanel.Size = New System.Drawing.Size(283, 422)
        Me.ResultPanel.TabIndex = 18
        '
        'RebuildAllButton
        '
        Me.RebuildAllButton.Location = New System.Drawing.Point(532, 92)
        Me.RebuildAllButton.Name = "RebuildAllButton"
        Me.RebuildAllButton.Size = New System.Drawing.Size(75, 23)
        Me.RebuildAllButton.TabIndex = 10
        Me.RebuildAllButton.Text = "Rebuild All"
        Me.RebuildAllButton.UseVisualStyleBackColor = True
        '
        'IndexMaintenance
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 422)
        Me.Controls.Add(Me.RefreshLinkLabel)
        Me.Controls.Add(Me.DownInstructionButton)
        Me.Controls.Add(Me.UpInstructionButton)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.OneToOneCheckbox)
        Me.Controls.Add(Me.KeyGridView)
        Me.Controls.Add(Me.DeleteInstructionButton)
        Me.Controls.Add(Me.NewInstructionButton)
        Me.Controls.Add(Me.RebuildAllButton)
        Me.Controls.Add(Me.RebuildButton)
        Me.Controls.Add(Me.ResultButton)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.KeyFormulasGridView)
        Me.Controls.Add(Me.KeyValuesLabel)
        Me.Controls.Add(Me.KeyValuesGridView)
        Me.Controls.Add(Me.IndicesLabel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ConnectionsComboBox)
        Me.Controls.Add(Me.ResultPanel)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "IndexMaintenance"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Index Maintenance"
        CType(Me.ConnectionsBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.KeyValuesGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.KeyValuesBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.KeyFormulasGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FormulaActionCollectionBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.KeyFormulaBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.ResultGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.M_NOMINALBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.KeyGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.KeyBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.X_KEYBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResultPanel.ResumeLayout(False)
        Me.ResultPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ConnectionsComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents IndicesLabel As System.Windows.Forms.Label
    Friend WithEvents KeyValuesGridView As System.Windows.Forms.DataGridView
    Friend WithEvents KeyValuesLabel As System.Windows.Forms.Label
    Friend WithEvents KeyFormulasGridView As System.Windows.Forms.DataGridView
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ResultButton As System.Windows.Forms.Button
    Friend WithEvents RebuildButton As System.Windows.Forms.Button
    Friend WithEvents NewInstructionButton As System.Windows.Forms.Button
    Friend WithEvents DeleteInstructionButton As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ResultGridView As System.Windows.Forms.DataGridView
    Friend WithEvents KeyGridView As System.Windows.Forms.DataGridView
    Friend WithEvents OneToOneCheckbox As System.Windows.Forms.CheckBox
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents ConnectionsBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents KeyFormulaBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents KeyValuesBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents FormulaActionCollectionBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents ItemGridView_KEYVALUE As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ItemGridView_Title As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UpInstructionButton As System.Windows.Forms.Button
    Friend WithEvents DownInstructionButton As System.Windows.Forms.Button
    Friend WithEvents M_NOMINALBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents TITLEDataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LEDGERDataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TYPEDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TAXCODEDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ALLOCATIONDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DETAILSTATUSDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EXTERNALALLOCDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SHOWUSERVALUEDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CURRENCYDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ACCESSDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents COMMIDDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents INPUTALLOWEDDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents COMPANYCODEDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN1DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN2DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN3DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN4DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN5DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN6DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN7DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN8DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN9DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NOMAN10DataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PROFILEDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LEDGERIDDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents USEBALANCECHECKDataGridViewCheckBoxColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents MINIMUMBALANCEDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MAXIMUMBALANCEDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IDDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ResultsLabel As System.Windows.Forms.Label
    Friend WithEvents KeyBindingSource As BindingSource
    Friend WithEvents RefreshLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents RebuildProgressBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ProgressStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents X_KEYBindingSource As BindingSource
    Friend WithEvents FormulaActionColumn As DataGridViewComboBoxColumn
    Friend WithEvents CompareString As DataGridViewTextBoxColumn
    Friend WithEvents ResultPanel As Panel
    Friend WithEvents NOMINALDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents TITLEDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents RebuildAllButton As Button
    Friend WithEvents KEYNAME As DataGridViewTextBoxColumn
    Friend WithEvents Title As DataGridViewTextBoxColumn
End Class
