' Tree node for choosing a table: either an empty placeholder prompting the user, or one built
' around a given table with its related tables and relationships.
Namespace Fenmetia.Insight

    Friend Class SelectableTableTreeNode
        Inherits TableTreeNode

        Friend Sub New()
            ' No table is given yet, so the prompt text below serves as the caption.
            MyBase.New(Nothing, False)

            Me.Text = "[Right click here to select a table]"
        End Sub

        Friend Sub New(ByVal table As Configuration.IDBTable, ByVal relatedTables As IEnumerable(Of Configuration.IDBTable), ByVal relationships As IEnumerable(Of Configuration.IRelationship))
            MyBase.New(table, True, relatedTables, relationships)
        End Sub

    End Class
End Namespace
