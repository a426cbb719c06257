<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CreateChart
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CreateChart))
        Me.CreateButton = New System.Windows.Forms.Button()
        Me.DataSet1 = New System.Data.DataSet()
        Me.CancelFormButton = New System.Windows.Forms.Button()
        Me.AddButton = New System.Windows.Forms.Button()
        Me.ItemRangeTextBox = New System.Windows.Forms.TextBox()
        Me.EditButton = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.QuartileCheckBox = New System.Windows.Forms.CheckBox()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.XAxisLabel = New System.Windows.Forms.Label()
        Me.SeriesNamesLabel = New System.Windows.Forms.Label()
        Me.ChartTitleTextBox = New System.Windows.Forms.TextBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.NumberColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RangeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColourColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SeriesName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FormImagePictureBox = New System.Windows.Forms.PictureBox()
        Me.FormDescriptionLabel = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.ItemRangeButton = New RefEditButtonControl()
        Me.ChartTitleButton = New RefEditButtonControl()
        Me.LabelsCheckBox = New System.Windows.Forms.CheckBox()
        Me.QuantityRangeTextBox = New System.Windows.Forms.TextBox()
        Me.QuantityRangeButton = New RefEditButtonControl()
        Me.SortComboBox = New System.Windows.Forms.ComboBox()
        Me.SortLabel = New System.Windows.Forms.Label()
        Me.SeriesNamesErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.XAxisErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.SortSequenceErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewComboBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FormImagePictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.SeriesNamesErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.XAxisErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SortSequenceErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CreateButton
        '
        Me.CreateButton.Location = New System.Drawing.Point(259, 420)
        Me.CreateButton.Name = "CreateButton"
        Me.CreateButton.Size = New System.Drawing.Size(73, 23)
        Me.CreateButton.TabIndex = 1
        Me.CreateButton.Text = "&OK"
        Me.CreateButton.UseVisualStyleBackColor = True
        '
        'DataSet1
        '
        Me.DataSet1.DataSetName = "NewDataSet"
        '
        'CancelFormButton
        '
        Me.CancelFormButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelFormButton.Location = New System.Drawing.Point(338, 420)
        Me.CancelFormButton.Name = "CancelFormButton"
        Me.CancelFormButton.Size = New System.Drawing.Size(73, 23)
        Me.CancelFormButton.TabIndex = 2
        Me.CancelFormButton.Text = "&Cancel"
        Me.CancelFormButton.UseVisualStyleBackColor = True
        '
        'AddButton
        '
        Me.AddButton.Location = New System.Drawing.Point(330, 278)
        Me.AddButton.Name = "AddButton"
        Me.AddButton.Size = New System.Drawing.Size(73, 23)
        Me.AddButton.TabIndex = 3
        Me.AddButton.Text = "&Add"
        Me.AddButton.UseVisualStyleBackColor = True
        '
        'ItemRangeTextBox
        '
        Me.ItemRangeTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ItemRangeTextBox.Location = New System.Drawing.Point(121, 32)
        Me.ItemRangeTextBox.Name = "ItemRangeTextBox"
        Me.ItemRangeTextBox.Size = New System.Drawing.Size(161, 20)
        Me.ItemRangeTextBox.TabIndex = 4
        '
        'EditButton
        '
        Me.EditButton.Location = New System.Drawing.Point(330, 307)
        Me.EditButton.Name = "EditButton"
        Me.EditButton.Size = New System.Drawing.Size(73, 23)
        Me.EditButton.TabIndex = 4
        Me.EditButton.Text = "&Edit"
        Me.EditButton.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.Location = New System.Drawing.Point(3, 7)
        Me.Label7.Margin = New System.Windows.Forms.Padding(3, 0, 16, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(99, 14)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Chart &Title"
        '
        'QuartileCheckBox
        '
        Me.QuartileCheckBox.AutoSize = True
        Me.QuartileCheckBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.QuartileCheckBox.Location = New System.Drawing.Point(121, 144)
        Me.QuartileCheckBox.Name = "QuartileCheckBox"
        Me.QuartileCheckBox.Size = New System.Drawing.Size(161, 17)
        Me.QuartileCheckBox.TabIndex = 12
        Me.QuartileCheckBox.Text = "Show &Quartiles"
        Me.QuartileCheckBox.UseVisualStyleBackColor = True
        '
        'DeleteButton
        '
        Me.DeleteButton.Location = New System.Drawing.Point(330, 336)
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.Size = New System.Drawing.Size(73, 23)
        Me.DeleteButton.TabIndex = 5
        Me.DeleteButton.Text = "&Remove"
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'XAxisLabel
        '
        Me.XAxisLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.XAxisLabel.AutoSize = True
        Me.XAxisLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.XAxisLabel.Location = New System.Drawing.Point(3, 93)
        Me.XAxisLabel.Margin = New System.Windows.Forms.Padding(3, 0, 16, 0)
        Me.XAxisLabel.Name = "XAxisLabel"
        Me.XAxisLabel.Size = New System.Drawing.Size(99, 13)
        Me.XAxisLabel.TabIndex = 7
        Me.XAxisLabel.Text = "Quantities (&X Axis)"
        '
        'SeriesNamesLabel
        '
        Me.SeriesNamesLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SeriesNamesLabel.BackColor = System.Drawing.Color.Transparent
        Me.SeriesNamesLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SeriesNamesLabel.Location = New System.Drawing.Point(3, 35)
        Me.SeriesNamesLabel.Margin = New System.Windows.Forms.Padding(3, 0, 16, 0)
        Me.SeriesNamesLabel.Name = "SeriesNamesLabel"
        Me.SeriesNamesLabel.Size = New System.Drawing.Size(99, 14)
        Me.SeriesNamesLabel.TabIndex = 3
        Me.SeriesNamesLabel.Text = "Series &Names"
        '
        'ChartTitleTextBox
        '
        Me.ChartTitleTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChartTitleTextBox.Location = New System.Drawing.Point(121, 4)
        Me.ChartTitleTextBox.Name = "ChartTitleTextBox"
        Me.ChartTitleTextBox.Size = New System.Drawing.Size(161, 20)
        Me.ChartTitleTextBox.TabIndex = 1
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridView1.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.NumberColumn, Me.RangeColumn, Me.ColourColumn, Me.SeriesName})
        Me.DataGridView1.Location = New System.Drawing.Point(8, 9)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DataGridView1.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.SystemColors.Highlight
        Me.DataGridView1.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.White
        Me.DataGridView1.RowTemplate.Height = 24
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(290, 103)
        Me.DataGridView1.TabIndex = 0
        Me.DataGridView1.TabStop = False
        '
        'NumberColumn
        '
        Me.NumberColumn.FillWeight = 30.2741!
        Me.NumberColumn.HeaderText = "No."
        Me.NumberColumn.Name = "NumberColumn"
        Me.NumberColumn.ReadOnly = True
        Me.NumberColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'RangeColumn
        '
        Me.RangeColumn.FillWeight = 130.7027!
        Me.RangeColumn.HeaderText = "Range"
        Me.RangeColumn.Name = "RangeColumn"
        Me.RangeColumn.ReadOnly = True
        Me.RangeColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'ColourColumn
        '
        Me.ColourColumn.FillWeight = 80.02309!
        Me.ColourColumn.HeaderText = "Colour"
        Me.ColourColumn.Name = "ColourColumn"
        Me.ColourColumn.ReadOnly = True
        Me.ColourColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColourColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'SeriesName
        '
        Me.SeriesName.HeaderText = "Series Name"
        Me.SeriesName.Name = "SeriesName"
        Me.SeriesName.Visible = False
        '
        'FormImagePictureBox
        '
        Me.FormImagePictureBox.Image = Global.Fenmetia.Insight.Charts.My.Resources.Resources.ChartIcon
        Me.FormImagePictureBox.Location = New System.Drawing.Point(10, 9)
        Me.FormImagePictureBox.Name = "FormImagePictureBox"
        Me.FormImagePictureBox.Size = New System.Drawing.Size(37, 37)
        Me.FormImagePictureBox.TabIndex = 25
        Me.FormImagePictureBox.TabStop = False
        '
        'FormDescriptionLabel
        '
        Me.FormDescriptionLabel.AutoSize = True
        Me.FormDescriptionLabel.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormDescriptionLabel.Location = New System.Drawing.Point(47, 20)
        Me.FormDescriptionLabel.Name = "FormDescriptionLabel"
        Me.FormDescriptionLabel.Size = New System.Drawing.Size(289, 19)
        Me.FormDescriptionLabel.TabIndex = 0
        Me.FormDescriptionLabel.Text = "Parameters for creating a variable width curve"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.AddButton)
        Me.Panel1.Controls.Add(Me.EditButton)
        Me.Panel1.Controls.Add(Me.TabControl1)
        Me.Panel1.Controls.Add(Me.DeleteButton)
        Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
        Me.Panel1.Controls.Add(Me.FormDescriptionLabel)
        Me.Panel1.Controls.Add(Me.FormImagePictureBox)
        Me.Panel1.Location = New System.Drawing.Point(7, 9)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(413, 405)
        Me.Panel1.TabIndex = 0
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(10, 247)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(314, 146)
        Me.TabControl1.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.DataGridView1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(306, 120)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Revenues / Costs (Y Axis)"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.DataGridView2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(306, 120)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Highlight Series"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'DataGridView2
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToDeleteRows = False
        Me.DataGridView2.AllowUserToResizeRows = False
        Me.DataGridView2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView2.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridView2.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.DataGridView2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewComboBoxColumn1, Me.DataGridViewTextBoxColumn3})
        Me.DataGridView2.Location = New System.Drawing.Point(8, 9)
        Me.DataGridView2.Name = "DataGridView2"
        Me.DataGridView2.RowHeadersVisible = False
        Me.DataGridView2.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DataGridView2.RowTemplate.Height = 24
        Me.DataGridView2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView2.Size = New System.Drawing.Size(290, 103)
        Me.DataGridView2.TabIndex = 12
        Me.DataGridView2.TabStop = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.ItemRangeButton, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.ChartTitleTextBox, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ChartTitleButton, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ItemRangeTextBox, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelsCheckBox, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.XAxisLabel, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.QuantityRangeTextBox, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.QuantityRangeButton, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.QuartileCheckBox, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.SortComboBox, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.SeriesNamesLabel, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label7, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.SortLabel, 0, 4)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(10, 58)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 6
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(314, 174)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'ItemRangeButton
        '
        Me.ItemRangeButton.BackgroundImage = CType(resources.GetObject("ItemRangeButton.BackgroundImage"), System.Drawing.Image)
        Me.ItemRangeButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ItemRangeButton.Location = New System.Drawing.Point(288, 31)
        Me.ItemRangeButton.Name = "ItemRangeButton"
        Me.ItemRangeButton.Size = New System.Drawing.Size(23, 22)
        Me.ItemRangeButton.TabIndex = 5
        Me.ItemRangeButton.Tag = "item"
        Me.ItemRangeButton.UseVisualStyleBackColor = True
        '
        'ChartTitleButton
        '
        Me.ChartTitleButton.BackgroundImage = CType(resources.GetObject("ChartTitleButton.BackgroundImage"), System.Drawing.Image)
        Me.ChartTitleButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ChartTitleButton.Location = New System.Drawing.Point(288, 3)
        Me.ChartTitleButton.Name = "ChartTitleButton"
        Me.ChartTitleButton.Size = New System.Drawing.Size(23, 22)
        Me.ChartTitleButton.TabIndex = 2
        Me.ChartTitleButton.Tag = "title"
        Me.ChartTitleButton.UseVisualStyleBackColor = True
        '
        'LabelsCheckBox
        '
        Me.LabelsCheckBox.AutoSize = True
        Me.LabelsCheckBox.Location = New System.Drawing.Point(121, 59)
        Me.LabelsCheckBox.Name = "LabelsCheckBox"
        Me.LabelsCheckBox.Size = New System.Drawing.Size(87, 17)
        Me.LabelsCheckBox.TabIndex = 6
        Me.LabelsCheckBox.Text = "Show &Labels"
        Me.LabelsCheckBox.UseVisualStyleBackColor = True
        '
        'QuantityRangeTextBox
        '
        Me.QuantityRangeTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QuantityRangeTextBox.Location = New System.Drawing.Point(121, 90)
        Me.QuantityRangeTextBox.Name = "QuantityRangeTextBox"
        Me.QuantityRangeTextBox.Size = New System.Drawing.Size(161, 20)
        Me.QuantityRangeTextBox.TabIndex = 8
        '
        'QuantityRangeButton
        '
        Me.QuantityRangeButton.BackgroundImage = CType(resources.GetObject("QuantityRangeButton.BackgroundImage"), System.Drawing.Image)
        Me.QuantityRangeButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.QuantityRangeButton.Location = New System.Drawing.Point(288, 89)
        Me.QuantityRangeButton.Name = "QuantityRangeButton"
        Me.QuantityRangeButton.Size = New System.Drawing.Size(23, 22)
        Me.QuantityRangeButton.TabIndex = 9
        Me.QuantityRangeButton.Tag = "quantity"
        Me.QuantityRangeButton.UseVisualStyleBackColor = True
        '
        'SortComboBox
        '
        Me.SortComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SortComboBox.FormattingEnabled = True
        Me.SortComboBox.Items.AddRange(New Object() {"Ascending", "Descending", "Manual"})
        Me.SortComboBox.Location = New System.Drawing.Point(121, 117)
        Me.SortComboBox.Name = "SortComboBox"
        Me.SortComboBox.Size = New System.Drawing.Size(95, 21)
        Me.SortComboBox.TabIndex = 11
        '
        'SortLabel
        '
        Me.SortLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SortLabel.Location = New System.Drawing.Point(3, 120)
        Me.SortLabel.Margin = New System.Windows.Forms.Padding(3, 0, 16, 0)
        Me.SortLabel.Name = "SortLabel"
        Me.SortLabel.Size = New System.Drawing.Size(99, 14)
        Me.SortLabel.TabIndex = 10
        Me.SortLabel.Text = "Sort Sequence"
        '
        'SeriesNamesErrorProvider
        '
        Me.SeriesNamesErrorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.SeriesNamesErrorProvider.ContainerControl = Me
        '
        'XAxisErrorProvider
        '
        Me.XAxisErrorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.XAxisErrorProvider.ContainerControl = Me
        '
        'SortSequenceErrorProvider
        '
        Me.SortSequenceErrorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.SortSequenceErrorProvider.ContainerControl = Me
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.FillWeight = 30.2741!
        Me.DataGridViewTextBoxColumn1.HeaderText = "No."
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.FillWeight = 130.7027!
        Me.DataGridViewTextBoxColumn2.HeaderText = "Range"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        Me.DataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewComboBoxColumn1
        '
        Me.DataGridViewComboBoxColumn1.FillWeight = 80.02309!
        Me.DataGridViewComboBoxColumn1.HeaderText = "Colour"
        Me.DataGridViewComboBoxColumn1.Name = "DataGridViewComboBoxColumn1"
        Me.DataGridViewComboBoxColumn1.ReadOnly = True
        Me.DataGridViewComboBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Series Name"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.Visible = False
        '
        'CreateChart
        '
        Me.AcceptButton = Me.CreateButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.CancelButton = Me.CancelFormButton
        Me.ClientSize = New System.Drawing.Size(426, 450)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.CancelFormButton)
        Me.Controls.Add(Me.CreateButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CreateChart"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Variable Width Curve"
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FormImagePictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.SeriesNamesErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.XAxisErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SortSequenceErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CreateButton As System.Windows.Forms.Button
    Friend WithEvents DataSet1 As System.Data.DataSet
    Friend WithEvents CancelFormButton As System.Windows.Forms.Button
    Friend WithEvents AddButton As System.Windows.Forms.Button
    Friend WithEvents ItemRangeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents EditButton As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents QuartileCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents XAxisLabel As System.Windows.Forms.Label
    Friend WithEvents SeriesNamesLabel As System.Windows.Forms.Label
    Friend WithEvents ChartTitleTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents FormImagePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents FormDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QuantityRangeButton As RefEditButtonControl
    Friend WithEvents ItemRangeButton As RefEditButtonControl
    Friend WithEvents ChartTitleButton As RefEditButtonControl
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents DataGridView2 As DataGridView
    Friend WithEvents SortLabel As Label
    Friend WithEvents SortComboBox As ComboBox
    Friend WithEvents LabelsCheckBox As CheckBox
    Friend WithEvents QuantityRangeTextBox As TextBox
    Friend WithEvents SeriesNamesErrorProvider As ErrorProvider
    Friend WithEvents XAxisErrorProvider As ErrorProvider
    Friend WithEvents SortSequenceErrorProvider As ErrorProvider
    Friend WithEvents NumberColumn As DataGridViewTextBoxColumn
    Friend WithEvents RangeColumn As DataGridViewTextBoxColumn
    Friend WithEvents ColourColumn As DataGridViewTextBoxColumn
    Friend WithEvents SeriesName As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
End Class
