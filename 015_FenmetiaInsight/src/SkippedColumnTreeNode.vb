' Query tree node captioned "Reserved Space" that shows the "Reserved" image when unselected and
' when selected.
Namespace Fenmetia.Insight

    Friend Class SkippedColumnTreeNode
        Inherits QueryTreeNode

        Friend Sub New()
            MyBase.New("Reserved Space")
            ' MyBase is required here because the shared ImageKey property below hides the
            ' inherited one.
            MyBase.ImageKey = SkippedColumnTreeNode.ImageKey
            Me.SelectedImageKey = SkippedColumnTreeNode.ImageKey
        End Sub

        Friend Shared ReadOnly Property ImageKey As String
            Get
                Return "Reserved"
            End Get
        End Property

    End Class
End Namespace
