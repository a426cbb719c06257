<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditSeries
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SeriesNameLabel = New System.Windows.Forms.Label()
        Me.SeriesNameTextBox = New System.Windows.Forms.TextBox()
        Me.SeriesNameButton = New Fenmetia.Insight.RefEditButtonControl()
        Me.SeriesRangeLabel = New System.Windows.Forms.Label()
        Me.SeriesRangeTextBox = New System.Windows.Forms.TextBox()
        Me.SeriesRangeButton = New Fenmetia.Insight.RefEditButtonControl()
        Me.ColourLabel = New System.Windows.Forms.Label()
        Me.ColourButton = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'SeriesNameLabel
        '
        Me.SeriesNameLabel.AutoSize = True
        Me.SeriesNameLabel.Location = New System.Drawing.Point(12, 15)
        Me.SeriesNameLabel.Name = "SeriesNameLabel"
        Me.SeriesNameLabel.Text = "Series Name:"
        '
        'SeriesNameTextBox
        '
        Me.SeriesNameTextBox.Location = New System.Drawing.Point(100, 12)
        Me.SeriesNameTextBox.Name = "SeriesNameTextBox"
        Me.SeriesNameTextBox.Size = New System.Drawing.Size(200, 20)
        Me.SeriesNameTextBox.TabIndex = 0
        '
        'SeriesNameButton
        '
        Me.SeriesNameButton.Location = New System.Drawing.Point(306, 11)
        Me.SeriesNameButton.Name = "SeriesNameButton"
        Me.SeriesNameButton.Size = New System.Drawing.Size(23, 22)
        Me.SeriesNameButton.TabIndex = 1
        '
        'SeriesRangeLabel
        '
        Me.SeriesRangeLabel.AutoSize = True
        Me.SeriesRangeLabel.Location = New System.Drawing.Point(12, 44)
        Me.SeriesRangeLabel.Name = "SeriesRangeLabel"
        Me.SeriesRangeLabel.Text = "Y Axis Range:"
        '
        'SeriesRangeTextBox
        '
        Me.SeriesRangeTextBox.Location = New System.Drawing.Point(100, 41)
        Me.SeriesRangeTextBox.Name = "SeriesRangeTextBox"
        Me.SeriesRangeTextBox.Size = New System.Drawing.Size(200, 20)
        Me.SeriesRangeTextBox.TabIndex = 2
        '
        'SeriesRangeButton
        '
        Me.SeriesRangeButton.Location = New System.Drawing.Point(306, 40)
        Me.SeriesRangeButton.Name = "SeriesRangeButton"
        Me.SeriesRangeButton.Size = New System.Drawing.Size(23, 22)
        Me.SeriesRangeButton.TabIndex = 3
        '
        'ColourLabel
        '
        Me.ColourLabel.AutoSize = True
        Me.ColourLabel.Location = New System.Drawing.Point(12, 73)
        Me.ColourLabel.Name = "ColourLabel"
        Me.ColourLabel.Text = "Colour:"
        '
        'ColourButton
        '
        Me.ColourButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ColourButton.Location = New System.Drawing.Point(100, 69)
        Me.ColourButton.Name = "ColourButton"
        Me.ColourButton.Size = New System.Drawing.Size(60, 22)
        Me.ColourButton.TabIndex = 4
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(173, 104)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 5
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(254, 104)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 6
        Me.Cancel_Button.Text = "Cancel"
        '
        'EditSeries
        '
        Me.AcceptButton = Me.OK_Button
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(341, 139)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.SeriesNameLabel, Me.SeriesNameTextBox, Me.SeriesNameButton,
            Me.SeriesRangeLabel, Me.SeriesRangeTextBox, Me.SeriesRangeButton, Me.ColourLabel, Me.ColourButton, Me.OK_Button, Me.Cancel_Button})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EditSeries"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add Series"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SeriesNameLabel As System.Windows.Forms.Label
    Friend WithEvents SeriesNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SeriesNameButton As Fenmetia.Insight.RefEditButtonControl
    Friend WithEvents SeriesRangeLabel As System.Windows.Forms.Label
    Friend WithEvents SeriesRangeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SeriesRangeButton As Fenmetia.Insight.RefEditButtonControl
    Friend WithEvents ColourLabel As System.Windows.Forms.Label
    Friend WithEvents ColourButton As System.Windows.Forms.Button
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
