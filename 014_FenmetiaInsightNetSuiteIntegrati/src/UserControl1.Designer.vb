<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserControl1
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.SheetsDataGridView = New System.Windows.Forms.DataGridView()
        Me.Selected = New Fenmetia.Insight.DataGridViewDisableCheckboxColumn()
        Me.SheetName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OKCancelFlowLayoutPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.ButtonUpload = New System.Windows.Forms.Button()
        Me.CheckBoxIgnoreHiddenCells = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.SheetsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.OKCancelFlowLayoutPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.AutoSize = True
        Me.TableLayoutPanel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.SheetsDataGridView, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.OKCancelFlowLayoutPanel, 1, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.CheckBoxIgnoreHiddenCells, 0, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(5)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.Padding = New System.Windows.Forms.Padding(5)
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(386, 341)
        Me.TableLayoutPanel2.TabIndex = 3
        '
        'SheetsDataGridView
        '
        Me.SheetsDataGridView.AllowUserToAddRows = False
        Me.SheetsDataGridView.AllowUserToDeleteRows = False
        Me.SheetsDataGridView.AllowUserToResizeRows = False
        Me.SheetsDataGridView.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.SheetsDataGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.SheetsDataGridView.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.SheetsDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.SheetsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.SheetsDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Selected, Me.SheetName})
        Me.TableLayoutPanel2.SetColumnSpan(Me.SheetsDataGridView, 2)
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.SheetsDataGridView.DefaultCellStyle = DataGridViewCellStyle2
        Me.SheetsDataGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SheetsDataGridView.Location = New System.Drawing.Point(9, 9)
        Me.SheetsDataGridView.Margin = New System.Windows.Forms.Padding(4)
        Me.SheetsDataGridView.Name = "SheetsDataGridView"
        Me.SheetsDataGridView.RowHeadersVisible = False
        Me.SheetsDataGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.SheetsDataGridView.RowTemplate.Height = 24
        Me.SheetsDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.SheetsDataGridView.Size = New System.Drawing.Size(368, 294)
        Me.SheetsDataGridView.TabIndex = 7
        '
        'Selected
        '
        Me.Selected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Selected.DataPropertyName = "Selected"
        Me.Selected.HeaderText = ""
        Me.Selected.MinimumWidth = 25
        Me.Selected.Name = "Selected"
        Me.Selected.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Selected.Width = 25
        '
        'SheetName
        '
        Me.SheetName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.SheetName.DataPropertyName = "Name"
        Me.SheetName.HeaderText = "Sheet"
        Me.SheetName.Name = "SheetName"
        Me.SheetName.ReadOnly = True
        Me.SheetName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'OKCancelFlowLayoutPanel
        '
        Me.OKCancelFlowLayoutPanel.AutoSize = True
        Me.OKCancelFlowLayoutPanel.Controls.Add(Me.ButtonClose)
        Me.OKCancelFlowLayoutPanel.Controls.Add(Me.ButtonUpload)
        Me.OKCancelFlowLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OKCancelFlowLayoutPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.OKCancelFlowLayoutPanel.Location = New System.Drawing.Point(179, 307)
        Me.OKCancelFlowLayoutPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.OKCancelFlowLayoutPanel.Name = "OKCancelFlowLayoutPanel"
        Me.OKCancelFlowLayoutPanel.Size = New System.Drawing.Size(202, 29)
        Me.OKCancelFlowLayoutPanel.TabIndex = 5
        '
        'ButtonClose
        '
        Me.ButtonClose.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ButtonClose.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ButtonClose.Location = New System.Drawing.Point(124, 3)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(75, 23)
        Me.ButtonClose.TabIndex = 3
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'ButtonUpload
        '
        Me.ButtonUpload.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ButtonUpload.AutoSize = True
        Me.OKCancelFlowLayoutPanel.SetFlowBreak(Me.ButtonUpload, True)
        Me.ButtonUpload.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ButtonUpload.Location = New System.Drawing.Point(43, 3)
        Me.ButtonUpload.Name = "ButtonUpload"
        Me.ButtonUpload.Size = New System.Drawing.Size(75, 23)
        Me.ButtonUpload.TabIndex = 0
        Me.ButtonUpload.Text = "Upload"
        Me.ButtonUpload.UseVisualStyleBackColor = True
        '
        'CheckBoxIgnoreHiddenCells
        '
        Me.CheckBoxIgnoreHiddenCells.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.CheckBoxIgnoreHiddenCells.AutoSize = True
        Me.CheckBoxIgnoreHiddenCells.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.CheckBoxIgnoreHiddenCells.Location = New System.Drawing.Point(8, 313)
        Me.CheckBoxIgnoreHiddenCells.Name = "CheckBoxIgnoreHiddenCells"
        Me.CheckBoxIgnoreHiddenCells.Size = New System.Drawing.Size(168, 17)
        Me.CheckBoxIgnoreHiddenCells.TabIndex = 0
        Me.CheckBoxIgnoreHiddenCells.Text = "Upload Values in Hidden Cells"
        Me.CheckBoxIgnoreHiddenCells.UseVisualStyleBackColor = True
        '
        'UserControl1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Name = "UserControl1"
        Me.Size = New System.Drawing.Size(386, 341)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        CType(Me.SheetsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.OKCancelFlowLayoutPanel.ResumeLayout(False)
        Me.OKCancelFlowLayoutPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents SheetsDataGridView As DataGridView
    Friend WithEvents Selected As Fenmetia.Insight.DataGridViewDisableCheckboxColumn
    Friend WithEvents SheetName As DataGridViewTextBoxColumn
    Friend WithEvents OKCancelFlowLayoutPanel As FlowLayoutPanel
    Friend WithEvents ButtonClose As Button
    Friend WithEvents ButtonUpload As Button
    Friend WithEvents CheckBoxIgnoreHiddenCells As CheckBox
End Class
