Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditSortItemDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EditSortItemDialog))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.FlowLayoutPanel4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.SortGroupBox = New System.Windows.Forms.GroupBox()
        Me.DescendingRadioButton = New System.Windows.Forms.RadioButton()
        Me.AscendingRadioButton = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel4.SuspendLayout()
        Me.SortGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel4, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.SortGroupBox, 0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'FlowLayoutPanel4
        '
        resources.ApplyResources(Me.FlowLayoutPanel4, "FlowLayoutPanel4")
        Me.FlowLayoutPanel4.Controls.Add(Me.CancelBtn)
        Me.FlowLayoutPanel4.Controls.Add(Me.OKButton)
        Me.FlowLayoutPanel4.Name = "FlowLayoutPanel4"
        '
        'CancelBtn
        '
        resources.ApplyResources(Me.CancelBtn, "CancelBtn")
        Me.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        resources.ApplyResources(Me.OKButton, "OKButton")
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Name = "OKButton"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'SortGroupBox
        '
        Me.SortGroupBox.Controls.Add(Me.DescendingRadioButton)
        Me.SortGroupBox.Controls.Add(Me.AscendingRadioButton)
        resources.ApplyResources(Me.SortGroupBox, "SortGroupBox")
        Me.SortGroupBox.Name = "SortGroupBox"
        Me.SortGroupBox.TabStop = False
        '
        'DescendingRadioButton
        '
        resources.ApplyResources(Me.DescendingRadioButton, "DescendingRadioButton")
        Me.DescendingRadioButton.Name = "DescendingRadioButton"
        Me.DescendingRadioButton.TabStop = True
        Me.DescendingRadioButton.Tag = "Desc"
        Me.DescendingRadioButton.UseVisualStyleBackColor = True
        '
        'AscendingRadioButton
        '
        resources.ApplyResources(Me.AscendingRadioButton, "AscendingRadioButton")
        Me.AscendingRadioButton.Name = "AscendingRadioButton"
        Me.AscendingRadioButton.TabStop = True
        Me.AscendingRadioButton.Tag = "Asc"
        Me.AscendingRadioButton.UseVisualStyleBackColor = True
        '
        'EditSortItemDialog
        '
        Me.AcceptButton = Me.OKButton
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelBtn
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "EditSortItemDialog"
        Me.ShowInTaskbar = False
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel4.ResumeLayout(False)
        Me.FlowLayoutPanel4.PerformLayout()
        Me.SortGroupBox.ResumeLayout(False)
        Me.SortGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents SortGroupBox As GroupBox
    Friend WithEvents DescendingRadioButton As RadioButton
    Friend WithEvents AscendingRadioButton As RadioButton
    Friend WithEvents FlowLayoutPanel4 As FlowLayoutPanel
    Friend WithEvents CancelBtn As Button
    Friend WithEvents OKButton As Button
End Class
End Namespace
