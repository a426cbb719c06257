Imports System.ComponentModel

Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class About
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
    Private components As IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        TableLayoutPanel1 = New TableLayoutPanel()
        TableLayoutPanel2 = New TableLayoutPanel()
        LabelEdition = New Label()
        LabelProduct = New Label()
        LinkLabelWebsite = New LinkLabel()
        LabelCopyright = New Label()
        LabelVersion = New Label()
        TableLayoutPanel1.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 2
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle())
        TableLayoutPanel1.Controls.Add(TableLayoutPanel2, 0, 0)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(9, 9)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 2
        TableLayoutPanel1.RowStyles.Add(New RowStyle())
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(389, 140)
        TableLayoutPanel1.TabIndex = 0
        ' 
        ' TableLayoutPanel2
        ' 
        TableLayoutPanel2.ColumnCount = 1
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel2.Controls.Add(LabelEdition, 0, 1)
        TableLayoutPanel2.Controls.Add(LabelProduct, 0, 0)
        TableLayoutPanel2.Controls.Add(LinkLabelWebsite, 0, 4)
        TableLayoutPanel2.Controls.Add(LabelCopyright, 0, 3)
        TableLayoutPanel2.Controls.Add(LabelVersion, 0, 2)
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.Location = New Point(0, 0)
        TableLayoutPanel2.Margin = New Padding(0)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        TableLayoutPanel2.RowCount = 5
        TableLayoutPanel1.SetRowSpan(TableLayoutPanel2, 2)
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle())
        TableLayoutPanel2.RowStyles.Add(New RowStyle())
        TableLayoutPanel2.RowStyles.Add(New RowStyle())
        TableLayoutPanel2.Size = New Size(389, 140)
        TableLayoutPanel2.TabIndex = 5
        ' 
        ' LabelEdition
        ' 
        LabelEdition.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LabelEdition.Location = New Point(5, 30)
        LabelEdition.Margin = New Padding(5, 0, 3, 0)
        LabelEdition.Name = "LabelEdition"
        LabelEdition.Size = New Size(343, 19)
        LabelEdition.TabIndex = 3
        LabelEdition.Text = "{0}"
        ' 
        ' LabelProduct
        ' 
        LabelProduct.AutoSize = True
        LabelProduct.Font = New Font("Segoe UI", 15F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        LabelProduct.Location = New Point(5, 0)
        LabelProduct.Margin = New Padding(5, 0, 3, 0)
        LabelProduct.Name = "LabelProduct"
        LabelProduct.Size = New Size(38, 28)
        LabelProduct.TabIndex = 0
        LabelProduct.Text = "{0}"
        ' 
        ' LinkLabelWebsite
        ' 
        LinkLabelWebsite.AutoSize = True
        LinkLabelWebsite.Font = New Font("Microsoft Sans Serif", 7.5F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LinkLabelWebsite.Location = New Point(5, 127)
        LinkLabelWebsite.Margin = New Padding(5, 0, 3, 0)
        LinkLabelWebsite.Name = "LinkLabelWebsite"
        LinkLabelWebsite.Size = New Size(19, 13)
        LinkLabelWebsite.TabIndex = 2
        LinkLabelWebsite.TabStop = True
        LinkLabelWebsite.Text = "{0}"
        ' 
        ' LabelCopyright
        ' 
        LabelCopyright.AutoSize = True
        LabelCopyright.Font = New Font("Segoe UI", 7.5F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LabelCopyright.Location = New Point(5, 115)
        LabelCopyright.Margin = New Padding(5, 0, 3, 0)
        LabelCopyright.Name = "LabelCopyright"
        LabelCopyright.Size = New Size(16, 12)
        LabelCopyright.TabIndex = 1
        LabelCopyright.Text = "{0}"
        ' 
        ' LabelVersion
        ' 
        LabelVersion.AutoSize = True
        LabelVersion.Font = New Font("Segoe UI", 7.5F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LabelVersion.Location = New Point(5, 103)
        LabelVersion.Margin = New Padding(5, 0, 3, 0)
        LabelVersion.Name = "LabelVersion"
        LabelVersion.Size = New Size(16, 12)
        LabelVersion.TabIndex = 1
        LabelVersion.Text = "{0}"
        ' 
        ' About
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Control
        ClientSize = New Size(407, 158)
        Controls.Add(TableLayoutPanel1)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "About"
        Padding = New Padding(9)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "About {0}"
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel2.ResumeLayout(False)
        TableLayoutPanel2.PerformLayout()
        ResumeLayout(False)
    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents LabelProduct As Label
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents LabelVersion As Label
    Friend WithEvents LabelCopyright As Label
    Friend WithEvents LinkLabelWebsite As LinkLabel
    Friend WithEvents LabelEdition As Label

End Class
End Namespace
