' Tree node for a table. It keeps the table as its data, shows its alias as text and its real name
' as a tooltip. It can add field nodes, and adds more-information nodes when related tables or
' relationships are supplied. The public constructors chain down to the four-argument one, passing
' Nothing for the arguments they omit.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Friend Class TableTreeNode
    Inherits QueryTreeNode

#Region "Constructors"

    Public Sub New(rootTable As IDBTable, includeFieldNodes As Boolean)

        Me.New(rootTable, includeFieldNodes, Nothing)

    End Sub

    Public Sub New(rootTable As IDBTable, includeFieldNodes As Boolean, relatedTables As IEnumerable(Of IDBTable))

        Me.New(rootTable, includeFieldNodes, relatedTables, Nothing)

    End Sub

    Friend Sub New(table As IDBTable, includeFieldNodes As Boolean, relatedTables As IEnumerable(Of IDBTable), relationships As IEnumerable(Of IRelationship))

        'Save the table object as Node.Tag
        Data = table

        'Make sure the Node Data is not Nothing
        If table IsNot Nothing Then
            ' The text shows the alias; the tooltip still gives the underlying table name. Callers
            ' such as QueryTreeView may overwrite the text afterwards.
            Me.Text = table.Alias
            Me.ToolTipText = table.Name

            If includeFieldNodes Then
                AddFieldNodes()
            End If

            ' Either list being non-empty is enough, and both lists are passed together. A list
            ' that is Nothing is handled by AddMoreInformationNodes.
            If (relatedTables IsNot Nothing AndAlso relatedTables.Count > 0) OrElse
               (relationships IsNot Nothing AndAlso relationships.Count > 0) Then
                AddMoreInformationNodes(relatedTables, relationships)
            End If
        End If

        'Set the Node's ImageKeys
        MyBase.ImageKey = TableTreeNode.ImageKey
        ' The shared key "Table" matches the image registered by QueryTreeView.
        SelectedImageKey = TableTreeNode.ImageKey

    End Sub

#End Region


#Region "Properties"

    Friend Shared ReadOnly Property ImageKey As String
        Get
            Return "Table"
        End Get
    End Property

    Friend ReadOnly Property Table As IDBTable
        Get
            Return CType(Data, IDBTable)
        End Get
    End Property


#End Region

End Class

End Namespace
