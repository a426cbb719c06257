Namespace Fenmetia.Insight
Partial Class QueryTreeView

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        ' 
        ' QueryTreeView
        ' 
        Me.ResumeLayout(False)

    End Sub

End Class

End Namespace
