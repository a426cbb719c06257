Namespace Fenmetia.Insight

Partial Class ExtendedDataGridView
    Inherits DataGridView

    Private Sub InitializeComponent()
        CType(Me, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        '
        'ExtendedDataGridView
        '
        BackgroundColor = Color.White
        CType(Me, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub
End Class

End Namespace
