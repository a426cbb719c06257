<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BudgetUploadUserControl
    Inherits Fenmetia.Insight.ExtendedUserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BudgetUploadUserControl))
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ButtonUpload = New System.Windows.Forms.Button()
        Me.CheckBoxIgnoreHiddenCells = New System.Windows.Forms.CheckBox()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.OKCancelFlowLayoutPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.SheetsDataGridView = New Fenmetia.Insight.ExtendedDataGridView()
        Me.Selected = New Fenmetia.Insight.DataGridViewDisableCheckboxColumn()
        Me.SheetName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OKCancelFlowLayoutPanel.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.SheetsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonUpload
        '
        resources.ApplyResources(Me.ButtonUpload, "ButtonUpload")
        Me.OKCancelFlowLayoutPanel.SetFlowBreak(Me.ButtonUpload, True)
        Me.ButtonUpload.Name = "ButtonUpload"
        Me.ButtonUpload.UseVisualStyleBackColor = True
        '
        'CheckBoxIgnoreHiddenCells
        '
        resources.ApplyResources(Me.CheckBoxIgnoreHiddenCells, "CheckBoxIgnoreHiddenCells")
        Me.CheckBoxIgnoreHiddenCells.Name = "CheckBoxIgnoreHiddenCells"
        Me.CheckBoxIgnoreHiddenCells.UseVisualStyleBackColor = True
        '
        'ButtonClose
        '
        resources.ApplyResources(Me.ButtonClose, "ButtonClose")
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'OKCancelFlowLayoutPanel
        '
        resources.ApplyResources(Me.OKCancelFlowLayoutPanel, "OKCancelFlowLayoutPanel")
        Me.OKCancelFlowLayoutPanel.Controls.Add(Me.ButtonClose)
        Me.OKCancelFlowLayoutPanel.Controls.Add(Me.ButtonUpload)
        Me.OKCancelFlowLayoutPanel.Name = "OKCancelFlowLayoutPanel"
        '
        'TableLayoutPanel2
        '
        resources.ApplyResources(Me.TableLayoutPanel2, "TableLayoutPanel2")
        Me.TableLayoutPanel2.Controls.Add(Me.SheetsDataGridView, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.CheckBoxIgnoreHiddenCells, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.OKCancelFlowLayoutPanel, 1, 1)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        '
        'SheetsDataGridView
        '
        Me.SheetsDataGridView.AllowUserToAddRows = False
        Me.SheetsDataGridView.AllowUserToDeleteRows = False
        Me.SheetsDataGridView.AllowUserToResizeRows = False
        Me.SheetsDataGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.SheetsDataGridView.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.SheetsDataGridView.BackgroundColor = System.Drawing.Color.White
        Me.SheetsDataGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.SheetsDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.SheetsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.SheetsDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Selected, Me.SheetName})
        Me.TableLayoutPanel2.SetColumnSpan(Me.SheetsDataGridView, 2)
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.SheetsDataGridView.DefaultCellStyle = DataGridViewCellStyle1
        resources.ApplyResources(Me.SheetsDataGridView, "SheetsDataGridView")
        Me.SheetsDataGridView.EmptyDataText = "No sheets found"
        Me.SheetsDataGridView.Name = "SheetsDataGridView"
        Me.SheetsDataGridView.RowHeadersVisible = False
        Me.SheetsDataGridView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle2.Padding = New System.Windows.Forms.Padding(1)
        Me.SheetsDataGridView.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.SheetsDataGridView.RowTemplate.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(2)
        Me.SheetsDataGridView.RowTemplate.Height = 24
        Me.SheetsDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.SheetsDataGridView.ShowEmptyDataText = True
        '
        'Selected
        '
        Me.Selected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCellsExceptHeader
        Me.Selected.DataPropertyName = "Selected"
        resources.ApplyResources(Me.Selected, "Selected")
        Me.Selected.Name = "Selected"
        Me.Selected.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'SheetName
        '
        Me.SheetName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.SheetName.DataPropertyName = "Name"
        resources.ApplyResources(Me.SheetName, "SheetName")
        Me.SheetName.Name = "SheetName"
        Me.SheetName.ReadOnly = True
        Me.SheetName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'BudgetUploadUserControl
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Name = "BudgetUploadUserControl"
        Me.OKCancelFlowLayoutPanel.ResumeLayout(False)
        Me.OKCancelFlowLayoutPanel.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        CType(Me.SheetsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButtonUpload As Button
    Friend WithEvents ButtonClose As Button
    Friend WithEvents CheckBoxIgnoreHiddenCells As CheckBox
    Friend WithEvents OKCancelFlowLayoutPanel As FlowLayoutPanel
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents SheetsDataGridView As ExtendedDataGridView
    Friend WithEvents SheetName As DataGridViewTextBoxColumn
    Friend WithEvents Selected As DataGridViewDisableCheckboxColumn
End Class
