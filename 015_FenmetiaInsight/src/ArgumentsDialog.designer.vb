Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ArgumentsDialog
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
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(ArgumentsDialog))
        CloseButton = New Button()
        ButtonOK = New Button()
        FunctionGroupBox = New GroupBox()
        TableLayoutPanel1 = New TableLayoutPanel()
        FunctionDescriptionLabel = New Label()
        ParameterLabel = New Label()
        ParameterDescriptionLabel = New Label()
        OptionsContextMenuStrip = New ContextMenuStrip(components)
        RefreshWorkbookMenuItem = New ToolStripMenuItem()
        SourceChangeMenuItem = New ToolStripMenuItem()
        ShowColumnHeadersMenuItem = New ToolStripMenuItem()
        ApplyDefaultTableStyleMenuItem = New ToolStripMenuItem()
        AutoRefreshOnToolStripMenuItem = New ToolStripMenuItem()
        Options = New Button()
        LookupButton = New Button()
        QueryEditorButton = New Button()
        ChooseColumnsContextMenuStrip = New ContextMenuStrip(components)
        ChooseColumnsToolStripMenuItem = New ToolStripMenuItem()
        AddListToolStripMenuItem = New ToolStripMenuItem()
        TableLayoutPanel2 = New TableLayoutPanel()
        TableLayoutPanel3 = New TableLayoutPanel()
        FlowLayoutPanel1 = New FlowLayoutPanel()
        FunctionGroupBox.SuspendLayout()
        OptionsContextMenuStrip.SuspendLayout()
        ChooseColumnsContextMenuStrip.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        TableLayoutPanel3.SuspendLayout()
        FlowLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' CloseButton
        ' 
        resources.ApplyResources(CloseButton, "CloseButton")
        CloseButton.DialogResult = DialogResult.Cancel
        CloseButton.Name = "CloseButton"
        CloseButton.UseVisualStyleBackColor = True
        ' 
        ' ButtonOK
        ' 
        resources.ApplyResources(ButtonOK, "ButtonOK")
        ButtonOK.Name = "ButtonOK"
        ButtonOK.UseVisualStyleBackColor = True
        ' 
        ' FunctionGroupBox
        ' 
        resources.ApplyResources(FunctionGroupBox, "FunctionGroupBox")
        TableLayoutPanel3.SetColumnSpan(FunctionGroupBox, 2)
        FunctionGroupBox.Controls.Add(TableLayoutPanel1)
        FunctionGroupBox.Name = "FunctionGroupBox"
        FunctionGroupBox.TabStop = False
        ' 
        ' TableLayoutPanel1
        ' 
        resources.ApplyResources(TableLayoutPanel1, "TableLayoutPanel1")
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        ' 
        ' FunctionDescriptionLabel
        ' 
        TableLayoutPanel2.SetColumnSpan(FunctionDescriptionLabel, 2)
        resources.ApplyResources(FunctionDescriptionLabel, "FunctionDescriptionLabel")
        FunctionDescriptionLabel.Name = "FunctionDescriptionLabel"
        ' 
        ' ParameterLabel
        ' 
        ParameterLabel.AutoEllipsis = True
        resources.ApplyResources(ParameterLabel, "ParameterLabel")
        ParameterLabel.Name = "ParameterLabel"
        ' 
        ' ParameterDescriptionLabel
        ' 
        resources.ApplyResources(ParameterDescriptionLabel, "ParameterDescriptionLabel")
        ParameterDescriptionLabel.Name = "ParameterDescriptionLabel"
        ' 
        ' OptionsContextMenuStrip
        ' 
        OptionsContextMenuStrip.Items.AddRange(New ToolStripItem() {RefreshWorkbookMenuItem, SourceChangeMenuItem, ShowColumnHeadersMenuItem, ApplyDefaultTableStyleMenuItem})
        OptionsContextMenuStrip.Name = "OptionsContextMenuStrip"
        resources.ApplyResources(OptionsContextMenuStrip, "OptionsContextMenuStrip")
        ' 
        ' RefreshWorkbookMenuItem
        ' 
        RefreshWorkbookMenuItem.Name = "RefreshWorkbookMenuItem"
        resources.ApplyResources(RefreshWorkbookMenuItem, "RefreshWorkbookMenuItem")
        ' 
        ' SourceChangeMenuItem
        ' 
        SourceChangeMenuItem.Name = "SourceChangeMenuItem"
        resources.ApplyResources(SourceChangeMenuItem, "SourceChangeMenuItem")
        ' 
        ' ShowColumnHeadersMenuItem
        ' 
        ShowColumnHeadersMenuItem.Name = "ShowColumnHeadersMenuItem"
        resources.ApplyResources(ShowColumnHeadersMenuItem, "ShowColumnHeadersMenuItem")
        ' 
        ' ApplyDefaultTableStyleMenuItem
        ' 
        ApplyDefaultTableStyleMenuItem.Name = "ApplyDefaultTableStyleMenuItem"
        resources.ApplyResources(ApplyDefaultTableStyleMenuItem, "ApplyDefaultTableStyleMenuItem")
        ' 
        ' AutoRefreshOnToolStripMenuItem
        ' 
        AutoRefreshOnToolStripMenuItem.Name = "AutoRefreshOnToolStripMenuItem"
        resources.ApplyResources(AutoRefreshOnToolStripMenuItem, "AutoRefreshOnToolStripMenuItem")
        ' 
        ' Options
        ' 
        resources.ApplyResources(Options, "Options")
        Options.Name = "Options"
        Options.UseVisualStyleBackColor = True
        ' 
        ' LookupButton
        ' 
        resources.ApplyResources(LookupButton, "LookupButton")
        LookupButton.Image = My.Resources.Resources.lookup_96
        LookupButton.Name = "LookupButton"
        LookupButton.UseVisualStyleBackColor = True
        ' 
        ' QueryEditorButton
        ' 
        resources.ApplyResources(QueryEditorButton, "QueryEditorButton")
        QueryEditorButton.ContextMenuStrip = ChooseColumnsContextMenuStrip
        QueryEditorButton.Name = "QueryEditorButton"
        QueryEditorButton.UseVisualStyleBackColor = True
        ' 
        ' ChooseColumnsContextMenuStrip
        ' 
        ChooseColumnsContextMenuStrip.Items.AddRange(New ToolStripItem() {ChooseColumnsToolStripMenuItem, AddListToolStripMenuItem})
        ChooseColumnsContextMenuStrip.Name = "ChooseColumnsContextMenuStrip"
        resources.ApplyResources(ChooseColumnsContextMenuStrip, "ChooseColumnsContextMenuStrip")
        ' 
        ' ChooseColumnsToolStripMenuItem
        ' 
        ChooseColumnsToolStripMenuItem.Name = "ChooseColumnsToolStripMenuItem"
        resources.ApplyResources(ChooseColumnsToolStripMenuItem, "ChooseColumnsToolStripMenuItem")
        ' 
        ' AddListToolStripMenuItem
        ' 
        AddListToolStripMenuItem.Name = "AddListToolStripMenuItem"
        resources.ApplyResources(AddListToolStripMenuItem, "AddListToolStripMenuItem")
        ' 
        ' TableLayoutPanel2
        ' 
        resources.ApplyResources(TableLayoutPanel2, "TableLayoutPanel2")
        TableLayoutPanel3.SetColumnSpan(TableLayoutPanel2, 2)
        TableLayoutPanel2.Controls.Add(FunctionDescriptionLabel, 0, 0)
        TableLayoutPanel2.Controls.Add(ParameterLabel, 0, 1)
        TableLayoutPanel2.Controls.Add(ParameterDescriptionLabel, 1, 1)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        ' 
        ' TableLayoutPanel3
        ' 
        resources.ApplyResources(TableLayoutPanel3, "TableLayoutPanel3")
        TableLayoutPanel3.Controls.Add(FunctionGroupBox, 0, 0)
        TableLayoutPanel3.Controls.Add(TableLayoutPanel2, 0, 1)
        TableLayoutPanel3.Controls.Add(QueryEditorButton, 0, 2)
        TableLayoutPanel3.Controls.Add(FlowLayoutPanel1, 1, 2)
        TableLayoutPanel3.Name = "TableLayoutPanel3"
        ' 
        ' FlowLayoutPanel1
        ' 
        resources.ApplyResources(FlowLayoutPanel1, "FlowLayoutPanel1")
        FlowLayoutPanel1.Controls.Add(CloseButton)
        FlowLayoutPanel1.Controls.Add(ButtonOK)
        FlowLayoutPanel1.Controls.Add(LookupButton)
        FlowLayoutPanel1.Controls.Add(Options)
        FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        ' 
        ' ArgumentsDialog
        ' 
        AcceptButton = ButtonOK
        resources.ApplyResources(Me, "$this")
        AutoScaleMode = AutoScaleMode.Dpi
        CancelButton = CloseButton
        Controls.Add(TableLayoutPanel3)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "ArgumentsDialog"
        ShowIcon = False
        ShowInTaskbar = False
        FunctionGroupBox.ResumeLayout(False)
        FunctionGroupBox.PerformLayout()
        OptionsContextMenuStrip.ResumeLayout(False)
        ChooseColumnsContextMenuStrip.ResumeLayout(False)
        TableLayoutPanel2.ResumeLayout(False)
        TableLayoutPanel3.ResumeLayout(False)
        TableLayoutPanel3.PerformLayout()
        FlowLayoutPanel1.ResumeLayout(False)
        FlowLayoutPanel1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents CloseButton As Button
    Friend WithEvents ButtonOK As Button
    Friend WithEvents FunctionGroupBox As GroupBox
    Friend WithEvents FunctionDescriptionLabel As Label
    Friend WithEvents ParameterLabel As Label
    Friend WithEvents ParameterDescriptionLabel As Label
    Friend WithEvents OptionsContextMenuStrip As ContextMenuStrip
    Friend WithEvents RefreshWorkbookMenuItem As ToolStripMenuItem
    Friend WithEvents SourceChangeMenuItem As ToolStripMenuItem
    Friend WithEvents AutoRefreshOnToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowColumnHeadersMenuItem As ToolStripMenuItem
    Friend WithEvents ApplyDefaultTableStyleMenuItem As ToolStripMenuItem
    Friend WithEvents Options As Button
    Friend WithEvents LookupButton As Button
    Friend WithEvents QueryEditorButton As Button
    Friend WithEvents ChooseColumnsContextMenuStrip As ContextMenuStrip
    Friend WithEvents ChooseColumnsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AddListToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
End Class
End Namespace
