Namespace Fenmetia.Insight
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DurationSelector
    Inherits System.Windows.Forms.UserControl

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
        Me.UnitsComboBox = New System.Windows.Forms.ComboBox()
        Me.ValueNumericUpDown = New System.Windows.Forms.NumericUpDown()
        CType(Me.ValueNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'UnitsComboBox
        '
        Me.UnitsComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.UnitsComboBox.FormattingEnabled = True
        Me.UnitsComboBox.Items.AddRange(New Object() {"Minute(s)", "Hour(s)", "Day(s)", "Month(s)"})
        Me.UnitsComboBox.Location = New System.Drawing.Point(56, 0)
        Me.UnitsComboBox.Name = "UnitsComboBox"
        Me.UnitsComboBox.Size = New System.Drawing.Size(75, 21)
        Me.UnitsComboBox.TabIndex = 7
        '
        'ValueNumericUpDown
        '
        Me.ValueNumericUpDown.Location = New System.Drawing.Point(0, 0)
        Me.ValueNumericUpDown.Name = "ValueNumericUpDown"
        Me.ValueNumericUpDown.Size = New System.Drawing.Size(50, 20)
        Me.ValueNumericUpDown.TabIndex = 6
        Me.ValueNumericUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'DurationSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.UnitsComboBox)
        Me.Controls.Add(Me.ValueNumericUpDown)
        Me.Name = "DurationSelector"
        Me.Size = New System.Drawing.Size(129, 20)
        CType(Me.ValueNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents UnitsComboBox As ComboBox
    Friend WithEvents ValueNumericUpDown As NumericUpDown
End Class
End Namespace
