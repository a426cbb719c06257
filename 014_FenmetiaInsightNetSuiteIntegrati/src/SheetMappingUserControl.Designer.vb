<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SheetMappingUserControl
    Inherits Fenmetia.Insight.ExtendedUserControl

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
        Me.MappingPropertyGrid = New System.Windows.Forms.PropertyGrid()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.RemoveButton = New System.Windows.Forms.Button()
        Me.AddButton = New System.Windows.Forms.Button()
        Me.EntityMappingTreeView1 = New Fenmetia.Insight.NetSuite.Integration.SheetMappingTreeView()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MappingPropertyGrid
        '
        Me.MappingPropertyGrid.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MappingPropertyGrid.Location = New System.Drawing.Point(260, 3)
        Me.MappingPropertyGrid.Name = "MappingPropertyGrid"
        Me.MappingPropertyGrid.Size = New System.Drawing.Size(274, 426)
        Me.MappingPropertyGrid.TabIndex = 4
        '
        'CloseButton
        '
        Me.CloseButton.Location = New System.Drawing.Point(3, 3)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(3, 3, 0, 3)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(75, 23)
        Me.CloseButton.TabIndex = 13
        Me.CloseButton.Text = "&Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FlowLayoutPanel1.Controls.Add(Me.CloseButton)
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(456, 432)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(78, 29)
        Me.FlowLayoutPanel1.TabIndex = 9
        '
        'Panel1
        '
        Me.Panel1.AutoSize = True
        Me.Panel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Panel1.Controls.Add(Me.RemoveButton)
        Me.Panel1.Controls.Add(Me.AddButton)
        Me.Panel1.Controls.Add(Me.MappingPropertyGrid)
        Me.Panel1.Controls.Add(Me.FlowLayoutPanel1)
        Me.Panel1.Controls.Add(Me.EntityMappingTreeView1)
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(535, 461)
        Me.Panel1.TabIndex = 11
        '
        'RemoveButton
        '
        Me.RemoveButton.Location = New System.Drawing.Point(73, 3)
        Me.RemoveButton.Name = "RemoveButton"
        Me.RemoveButton.Size = New System.Drawing.Size(63, 23)
        Me.RemoveButton.TabIndex = 11
        Me.RemoveButton.Text = "&Delete"
        Me.RemoveButton.UseVisualStyleBackColor = True
        '
        'AddButton
        '
        Me.AddButton.Image = My.Resources.Resources.DownArrow
        Me.AddButton.Location = New System.Drawing.Point(3, 3)
        Me.AddButton.Name = "AddButton"
        Me.AddButton.Size = New System.Drawing.Size(64, 23)
        Me.AddButton.TabIndex = 10
        Me.AddButton.Text = "&Add"
        Me.AddButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.AddButton.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.AddButton.UseVisualStyleBackColor = True
        '
        'EntityMappingTreeView1
        '
        Me.EntityMappingTreeView1.DataSource = Nothing
        Me.EntityMappingTreeView1.HideSelection = False
        Me.EntityMappingTreeView1.ImageKey = "folder"
        Me.EntityMappingTreeView1.ItemHeight = 17
        Me.EntityMappingTreeView1.Location = New System.Drawing.Point(4, 29)
        Me.EntityMappingTreeView1.Name = "EntityMappingTreeView1"
        Me.EntityMappingTreeView1.SelectedImageKey = "folder"
        Me.EntityMappingTreeView1.Size = New System.Drawing.Size(250, 400)
        Me.EntityMappingTreeView1.TabIndex = 8
        '
        'SheetMappingUserControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.Panel1)
        Me.Margin = New System.Windows.Forms.Padding(3, 3, 1, 1)
        Me.Name = "SheetMappingUserControl"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(544, 470)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MappingPropertyGrid As Windows.Forms.PropertyGrid
    Friend WithEvents EntityMappingTreeView1 As Fenmetia.Insight.NetSuite.Integration.SheetMappingTreeView
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents FlowLayoutPanel1 As Windows.Forms.FlowLayoutPanel
    Friend WithEvents Panel1 As Windows.Forms.Panel
    Friend WithEvents RemoveButton As Windows.Forms.Button
    Friend WithEvents AddButton As Windows.Forms.Button
End Class
