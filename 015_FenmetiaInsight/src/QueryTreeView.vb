' Tree of the tables and relationships behind a query. Assigning QueryBuilderContext captures its
' SQL text and raises QueryChanged. BuildTree adds one root for the main list and then one root
' for each additional list. For the roots that come from a query context, it briefly swaps the
' shared context, model and SQL, because AddRootNode reads that instance state. Expanding a table
' or relationship node fills in its children the first time. The mouse handlers track drag state
' and the last press point, which GetCurrentNode hit-tests.
Imports ActiveQueryBuilder.Core
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Friend Class QueryTreeView
    Inherits TreeView

#Region "Member Variables"

    Friend Const UncheckedBoxImage As String = "UncheckedBox"
    Friend Const CheckedBoxImage As String = "CheckedBox"
    Friend Const FolderImage As String = "Folder"

    Private Const MoreInformationNodeText As String = "More Information"
    ''' <summary>
    ''' SQL text captured from the context when it is assigned. CommandText exposes it, and
    ''' AddRootNode parses relationships from it.
    ''' </summary>
    Private _originalSQL As String
    Private _qbc As SQLQueryContext

    ''' <summary>
    ''' Location of the last mouse press of any button, used by GetCurrentNode.
    ''' </summary>
    Private _mousePosition As Point

#End Region


#Region "Properties"

    ''' <summary>
    ''' True while the left button is held down. It is cleared on button release or on a drop.
    ''' </summary>
    Friend Property EnableDragDrop As Boolean = False

    Friend ReadOnly Property CommandText As String
        Get
            Return _originalSQL
        End Get
    End Property

    Friend Property QueryBuilderContext As SQLQueryContext
        Get
            Return _qbc
        End Get
        Set(value As SQLQueryContext)
            ' Assigning Nothing is ignored: the previous context and SQL stay in place and no
            ' event is raised.
            If value IsNot Nothing Then
                _qbc = value
                Me._originalSQL = _qbc.SQLQuery.SQL
                OnQueryChanged(New EventArgs)
            End If
        End Set
    End Property

    Friend Property Model As DBModel

    Friend Property XDIFObject As IList

    ''' <summary>
    ''' Each additional list gets its own root, built from its own context and that context
    ''' connection's model.
    ''' </summary>
    Friend Property AdditionalListQBContexts As Dictionary(Of List, SQLQueryContext) = New Dictionary(Of List, SQLQueryContext)

#End Region


#Region "Constructors"

    Public Sub New()

        ' Images are registered under the same keys the nodes use. Table and relationship nodes
        ' both use the key "Table", so they share an image.
        Me.ImageList = New ImageList

        Me.ImageList.Images.Add(FolderImage, My.Resources.Folder_96)
        Me.ImageList.Images.Add(TableTreeNode.ImageKey, My.Resources.Table_96)
        Me.ImageList.Images.Add(ColumnTreeNode.ImageKey, My.Resources.TableRow_96)
        Me.ImageList.Images.Add(FormulaColumnTreeNode.ImageKey, My.Resources.FunctionWizard_96)
        Me.ImageList.Images.Add(SkippedColumnTreeNode.ImageKey, My.Resources.Reserved_96)
        ShowNodeToolTips = True

    End Sub


#End Region

#Region "Methods and Functions"

    ''' <summary>
    ''' Builds a TreeView control based on a listobject tablename and its related tablenames.
    ''' </summary>
    ''' <param name="dbModel">Model containing table and relationship information.</param>
    ''' <param name="qbContext">ActiveQueryBuilder control object initialized with the current Excel defined name.</param>
    ''' <param name="xdifObject">List Or ListColumnSet that owns the Query.</param>
    Private Sub BuildTree(dbModel As DBModel, qbContext As SQLQueryContext, xdifObject As IList)

        ' With no model, no nodes are added for this list.
        If dbModel Is Nothing Then Return

        Dim rootTable As DBTable = Nothing
        If qbContext IsNot Nothing Then
            ' The root table is the one the model resolves from the context's query at index 0.
            rootTable = dbModel.GetTableFromCommandText(qbContext.SQLQuery, 0)
            If rootTable IsNot Nothing Then
                Dim savedContext As SQLQueryContext = _qbc
                Dim savedModel As DBModel = Model
                Dim savedSQL As String = _originalSQL
                ' AddRootNode reads _qbc, Model and CommandText, so the state is switched to this
                ' list's context and model only when the context differs from the current one.
                If qbContext IsNot savedContext Then
                    _qbc = qbContext
                    Model = dbModel
                    _originalSQL = qbContext.SQLQuery.SQL
                End If
                ' The Finally block restores the main context, model and SQL even if building
                ' throws. Without it, the view would stay pointed at another list.
                Try
                    AddRootNode(rootTable, False, xdifObject.DisplayName)
                Finally
                    _qbc = savedContext
                    Model = savedModel
                    _originalSQL = savedSQL
                End Try
            End If
        End If

        Dim resultQuery As QueryInfo = xdifObject.ResultQuery
        If xdifObject.ResultQuery Is Nothing Then
            resultQuery = xdifObject.Query
        End If

        ' Used only when no root could be resolved from a context. The first used table becomes
        ' the root and the rest become related tables, with no relationships. For example, used
        ' tables A, B, C give root A with related B and C; the loop starts at 1 to skip the root.
        If rootTable Is Nothing AndAlso resultQuery.UsedTables IsNot Nothing AndAlso resultQuery.UsedTables.Any() Then
            Dim dbTableInfo As DBTableInfo = resultQuery.UsedTables.First()
            rootTable = dbModel.DBTables(dbTableInfo.Name)
            Dim dbTableInfos As New List(Of DBTable)
            For i As Integer = 1 To resultQuery.UsedTables.Count - 1
                dbTableInfos.Add(dbModel.DBTables(resultQuery.UsedTables.ElementAt(i).Name))
            Next

            AddRootNode(rootTable, dbTableInfos, Nothing, False, xdifObject.DisplayName)
        End If

    End Sub

    ''' <summary>
    ''' Order of roots: the optional formula node first, then the main list, then each additional
    ''' list in dictionary order.
    ''' </summary>
    Friend Sub BuildTree(showSpecialColumns As Boolean)

        If showSpecialColumns Then
            Nodes.Add(New FormulaColumnTreeNode)
        End If
        BuildTree(Model, QueryBuilderContext, XDIFObject)
        For Each list As List In AdditionalListQBContexts.Keys
            Dim listModel As DBModel = AdditionalListQBContexts(list).Connection.GetDBModel
            BuildTree(listModel, AdditionalListQBContexts(list), list)
        Next
        ' Scrolls the first node into view; this is the formula node when one was added.
        Nodes(0).EnsureVisible()

    End Sub


    ''' <summary>
    ''' Combines the tables actually present in the query-builder context with the root table's
    ''' relationships from the model. Joins found in the SQL take priority over the model's
    ''' versions.
    ''' </summary>
    Friend Function AddRootNode(rootTable As DBTable, isSelectable As Boolean, text As String) As TableTreeNode

        Dim visibleTables As New List(Of Relationship)

        ' Each query table is mapped to its model table by schema, name and alias; the next step
        ' drops the hidden ones.
        Dim models As ICollection(Of SQLTable) = ActiveQueryBuilderHelper.GetTables(QueryBuilderContext)

        Dim resultItems As Dictionary(Of SQLTable, DBTable)

        'Populate Dictionary with model items
        resultItems = models.ToDictionary(Function(st) st, Function(st) Model.GetTable(st.MetadataTable.SchemaName, st.MetadataTable.Name, st.Alias))

        'Remove hidden tables from Dictionary
        Dim relatedTables As Dictionary(Of SQLTable, DBTable) = resultItems.Where(Function(kvp) kvp.Value.IsVisible).ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
        ' Only these cardinalities are taken from the model, and only the visible ones seed the
        ' relationship list.
        Dim relationships As IEnumerable(Of Relationship) = rootTable.GetRelationships({"1..1", "n..1", "n..n"})

        visibleTables.AddRange((From item In relationships Where item.IsVisible Select item))

        ' Relationships parsed from the captured SQL, so they reflect the joins actually written
        ' in the query.
        Dim tempRelationships = Model.GetRelationshipsFromCommandText(CommandText)
        Dim sqlTables As New List(Of SQLTable)
        Dim updatedRelationships As New List(Of Relationship)

        ' Whether name matching is case-sensitive follows the model's setting.
        Dim comparisonType As StringComparison = StringHelper.GetOrdinalComparison(Model.CaseSensitive)
        For i As Integer = 0 To tempRelationships.Count - 1
            Dim tempRelationship As Relationship = tempRelationships(i)

            ' For a relationship starting at the root, two kinds of query tables are collected for
            ' removal from the related-table list. The first is a table joined through a
            ' relationship between the same tables and columns. The second is an aliased table
            ' (alias differs from its name, ignoring case) whose name is the relationship's
            ' target.
            If tempRelationship.FromObjectName.Equals(rootTable.Name, comparisonType) Then
                sqlTables.AddRange(relatedTables.Where(Function(kvp) (kvp.Key.FromRelation IsNot Nothing AndAlso Model.CreateRelationship(kvp.Key.FromRelation).IsBetweenSameTables(tempRelationship) AndAlso Model.CreateRelationship(kvp.Key.FromRelation).IsBetweenSameColumns(tempRelationship)) _
                                                                   OrElse (Not kvp.Value.Alias.Equals(kvp.Value.Name, StringComparison.OrdinalIgnoreCase) AndAlso kvp.Value.Name.Equals(tempRelationship.ToObjectName, comparisonType))) _
                               .Select(Function(kvp) kvp.Key))
                updatedRelationships.Add(tempRelationship)
            End If
        Next

        For Each sqlTable As SQLTable In sqlTables
            relatedTables.Remove(sqlTable)
        Next

        ' Merge step. A visible query relationship replaces a model relationship that has the same
        ' display name, tables and columns; otherwise it is appended. For example, a query join
        ' Customer to Orders on the same columns replaces the model entry, while one with a
        ' different display name becomes an extra entry.
        For Each updatedRelationship As Relationship In updatedRelationships
            If updatedRelationship.IsVisible Then
                Dim found = False
                For updateIndex As Integer = 0 To visibleTables.Count - 1
                    If visibleTables(updateIndex).DisplayName = updatedRelationship.DisplayName AndAlso visibleTables(updateIndex).IsBetweenSameTables(updatedRelationship) AndAlso visibleTables(updateIndex).IsBetweenSameColumns(updatedRelationship) Then
                        visibleTables(updateIndex) = updatedRelationship
                        found = True
                        Exit For
                    End If
                Next

                If Not found Then
                    visibleTables.Add(updatedRelationship)
                End If
            End If
        Next

        ' The tables that were not claimed and the merged relationships are passed on to build the
        ' node.
        Return AddRootNode(rootTable, relatedTables.Values, visibleTables, isSelectable, text)

    End Function

    ''' <summary>
    ''' Returns the node under the last mouse-press point. It returns Nothing when that point hits
    ''' no node or hits a node that is not a QueryTreeNode.
    ''' </summary>
    Friend Function GetCurrentNode() As QueryTreeNode

        Dim node As QueryTreeNode = Nothing
        Dim treeViewHitTestInfo As TreeViewHitTestInfo = Me.HitTest(Me._mousePosition.X, Me._mousePosition.Y)
        If TypeOf treeViewHitTestInfo.Node Is QueryTreeNode Then
            node = DirectCast(treeViewHitTestInfo.Node, QueryTreeNode)
        End If
        Return node

    End Function


#End Region

#Region "Events"

    Friend Event QueryChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Raised from the QueryBuilderContext setter after a new context is stored.
    ''' </summary>
    Protected Overridable Sub OnQueryChanged(e As EventArgs)

        RaiseEvent QueryChanged(Me, e)

    End Sub

    Protected Overrides Sub OnAfterExpand(e As TreeViewEventArgs)

        MyBase.OnAfterExpand(e)

        If TypeOf e.Node Is TableTreeNode OrElse
           TypeOf e.Node Is RelationshipTreeNode Then

            Dim node As QueryTreeNode = CType(e.Node, QueryTreeNode)
            ' IsPopulated makes the children load only once, on the first expand.
            If Not node.IsPopulated Then
                node.AddFieldAndRelationshipNodes()
            End If
            node = Nothing

        End If

    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)

        ' Only the left button arms dragging. The position is recorded before calling the base
        ' class, so MouseDown handlers calling GetCurrentNode already see the new point.
        If e.Button = MouseButtons.Left Then
            EnableDragDrop = True
        End If

        Me._mousePosition = e.Location

        MyBase.OnMouseDown(e)

    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)

        If e.Button = MouseButtons.Left Then
            EnableDragDrop = False
        End If

        MyBase.OnMouseUp(e)

    End Sub

    Protected Overrides Sub OnDragEnter(e As DragEventArgs)
        ' Every drag entering the tree is offered as a move, whatever data it carries.
        e.Effect = DragDropEffects.Move

        MyBase.OnDragEnter(e)
    End Sub

    Protected Overrides Sub OnDragDrop(e As DragEventArgs)

        ' A drop also ends the drag, so the flag is cleared here as well as on mouse up.
        EnableDragDrop = False

        MyBase.OnDragDrop(e)

    End Sub

    Private Overloads Function AddRootNode(rootTable As DBTable, relatedTables As IEnumerable(Of DBTable), relationships As IEnumerable(Of Relationship), isSelectable As Boolean, text As String) As TableTreeNode

        Dim rootNode As TableTreeNode

        ' Selectable roots use a SelectableTableTreeNode. Other roots use a TableTreeNode with
        ' field nodes. The caller's text replaces the default alias text.
        If isSelectable Then
            rootNode = New SelectableTableTreeNode(rootTable, relatedTables, relationships)
        Else
            rootNode = New TableTreeNode(rootTable, True, relatedTables, relationships)
        End If
        rootNode.Text = text
        rootNode.Expand()
        Me.Nodes.Add(rootNode)
        Return rootNode

    End Function

#End Region

End Class

End Namespace
