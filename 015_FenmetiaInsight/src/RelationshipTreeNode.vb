' Tree node for a relationship. It keeps the relationship as its data and shows its display name.
' It can add field nodes, and it adds more-information nodes when a non-empty relationship list is
' given. It uses the "Table" image key, the same key as table nodes.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Friend Class RelationshipTreeNode
    Inherits QueryTreeNode

    Public Sub New(relationship As Relationship, includeFieldNodes As Boolean)

        ' The short form passes Nothing, so no more-information nodes are added.
        Me.New(relationship, includeFieldNodes, Nothing)

    End Sub

    Friend Sub New(relationship As Relationship, includeFieldNodes As Boolean, relationships As IEnumerable(Of IRelationship))

        Data = relationship

        ' A Nothing relationship leaves the text empty, but the image keys are still set.
        If relationship IsNot Nothing Then
            Text = relationship.GetDisplayName(True)

            If includeFieldNodes Then
                AddFieldNodes()
            End If

            If relationships IsNot Nothing AndAlso relationships.Any Then
                AddMoreInformationNodes(Nothing, relationships)
            End If

        End If

        ' MyBase is used because the shared ImageKey hides the inherited instance property.
        MyBase.ImageKey = ImageKey
        SelectedImageKey = ImageKey

    End Sub

    Friend Shared ReadOnly Property ImageKey As String
        Get
            Return "Table"
        End Get
    End Property

    Friend ReadOnly Property Relationship As Relationship
        Get
            Return CType(Data, Relationship)
        End Get
    End Property

End Class
End Namespace
