' Tree node labelled "Formula" whose normal and selected images both use the shared "Fx" key.
Namespace Fenmetia.Insight

    Friend Class FormulaColumnTreeNode
        Inherits QueryTreeNode

        Friend Sub New()
            MyBase.New("Formula")
            
            ' The shared ImageKey hides the inherited one, so MyBase is needed to set the node's
            ' own key.
            MyBase.ImageKey = ImageKey
            Me.SelectedImageKey = ImageKey 
            
        End Sub

        Friend Shared ReadOnly Property ImageKey As String
            
            Get
                Return "Fx"
            End Get
            
        End Property
        
    End Class
End Namespace
