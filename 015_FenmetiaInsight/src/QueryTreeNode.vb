Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' A node of the QueryTreeView whose Data is a table, a relationship or a column. Table and
    ''' relationship nodes list their columns, and a "More Information" folder of the related tables
    ''' and relationships, whose own columns load when they are first expanded.
    ''' </summary>
    Friend MustInherit Class QueryTreeNode
        Inherits TreeNode

        Friend Const MoreInformationNodeText As String = "More Information"

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(text As String)
            MyBase.New(text)
        End Sub

        ''' <summary>
        ''' The table, relationship or column the node stands for (kept in Tag).
        ''' </summary>
        Friend Property Data As Object
            Get
                Return Tag
            End Get
            Set(value As Object)
                Tag = value
            End Set
        End Property

        ''' <summary>
        ''' True once the column nodes have been added.
        ''' </summary>
        Friend Property IsPopulated As Boolean

        ''' <summary>
        ''' Adds one node per column of the table, or of the relationship's target columns.
        ''' </summary>
        Protected Sub AddFieldNodes()
            Dim columns As IEnumerable(Of IDBColumn) = Nothing
            If TypeOf Data Is IDBTable Then
                columns = DirectCast(Data, IDBTable).DBColumns
            ElseIf TypeOf Data Is IRelationship Then
                columns = DirectCast(Data, IRelationship).ToDBColumns
            End If

            If columns IsNot Nothing Then
                For Each column In columns
                    Nodes.Add(New ColumnTreeNode(column))
                Next
            End If
            IsPopulated = True
        End Sub

        ''' <summary>
        ''' Adds a folder holding the related tables and relationships, without their columns.
        ''' </summary>
        Protected Sub AddMoreInformationNodes(relatedTables As IEnumerable(Of IDBTable), relationships As IEnumerable(Of IRelationship))
            Dim folder As New TreeNode(MoreInformationNodeText) With {.ImageKey = "Folder", .SelectedImageKey = "Folder"}

            If relatedTables IsNot Nothing Then
                For Each table In relatedTables
                    folder.Nodes.Add(New TableTreeNode(table, False))
                Next
            End If

            If relationships IsNot Nothing Then
                For Each relationship In relationships.OfType(Of Relationship)()
                    folder.Nodes.Add(New RelationshipTreeNode(relationship, False))
                Next
            End If

            Nodes.Add(folder)
        End Sub

        ''' <summary>
        ''' Adds the columns of a node built without them, on its first expansion.
        ''' </summary>
        Friend Sub AddFieldAndRelationshipNodes()
            If IsPopulated Then Return
            Dim moreInformation = Nodes.Cast(Of TreeNode).FirstOrDefault(Function(n) n.Text = MoreInformationNodeText)
            If moreInformation IsNot Nothing Then Nodes.Remove(moreInformation)
            AddFieldNodes()
            If moreInformation IsNot Nothing Then Nodes.Add(moreInformation)
        End Sub

    End Class

    ''' <summary>
    ''' Node whose Data is a column, labelled with its alias.
    ''' </summary>
    Friend Class ColumnTreeNode
        Inherits QueryTreeNode

        Friend Sub New(column As IDBColumn)
            MyBase.New(If(String.IsNullOrEmpty(column.Alias), column.Name, column.Alias))
            Data = column
            ToolTipText = column.Name
            IsPopulated = True
            MyBase.ImageKey = ColumnTreeNode.ImageKey
            SelectedImageKey = ColumnTreeNode.ImageKey
        End Sub

        Friend Shared Shadows ReadOnly Property ImageKey As String
            Get
                Return "Column"
            End Get
        End Property

        Friend ReadOnly Property Column As IDBColumn
            Get
                Return CType(Data, IDBColumn)
            End Get
        End Property

    End Class
End Namespace
