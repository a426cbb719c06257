' A Windows Forms control that lists sheet mappings in a tree and shows the selected mapping in a
' property grid, passing every change to a controller through the events it raises. InitialiseView
' must run first: it stores the view model, binds the tree to the view model's SheetMappings and
' subscribes to its PropertyChanged, which ClosingView later detaches. Adding, removing, renaming,
' looking up and address edits are not done here but announced as events. The tree is kept in step
' by the handlers and by RefreshView. The IsAddingSheetMapping flag links an add request to the
' next tree selection, so that the new node opens for renaming.
Imports System.ComponentModel

Public Class SheetMappingUserControl
    Inherits ExtendedUserControl
    Implements ISheetMappingView

#Region "Properties"

    ''' <summary>
    ''' Holds the view model given to InitialiseView; it stays Nothing until then, and ViewModel
    ''' returns this field.
    ''' </summary>
    Private _viewModel As ISheetMappingViewModel

    ''' <summary>
    ''' Set to True just before AddMapping is raised and cleared by the next AfterSelect, so only
    ''' that one selection puts the node into label editing.
    ''' </summary>
    Private Property IsAddingSheetMapping As Object = False

    ''' <summary>
    ''' The last menu built for each kind is kept so that it can be disposed when the menu is
    ''' rebuilt and when the control is disposed.
    ''' </summary>
    Private _rightClickMenu As ContextMenuStrip
    Private _addMenu As ContextMenuStrip

#End Region


#Region "Constructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region "Public Methods"

    Public Sub InitialiseView(ByVal viewModel As ISheetMappingViewModel) Implements ISheetMappingView.InitialiseView
        _viewModel = viewModel

        EntityMappingTreeView1.DataSource = viewModel.SheetMappings
        EntityMappingTreeView1.BuildTree()

        ' Removing the handler before adding it means a second call with the same view model still
        ' leaves a single subscription.
        RemoveHandler CType(viewModel, INotifyPropertyChanged).PropertyChanged, AddressOf SelectChange
        AddHandler CType(viewModel, INotifyPropertyChanged).PropertyChanged, AddressOf SelectChange

        ' Stays disabled until AfterSelect finds a selected mapping.
        RemoveButton.Enabled = False

        MappingPropertyGrid.PropertySort = PropertySort.Categorized
    End Sub

    Public Sub RefreshView() Implements ISheetMappingView.RefreshView
        ' Node texts and the grid follow the mappings' current names and values.
        RefreshNodeTexts(EntityMappingTreeView1.Nodes)
        MappingPropertyGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Walks the whole tree depth first and resets each mapping node's text from its ToString. A
    ''' node that is being edited is skipped so the label the user is typing is not overwritten.
    ''' Nodes without a Tag keep their text.
    ''' </summary>
    Private Shared Sub RefreshNodeTexts(nodes As TreeNodeCollection)
        For Each node As TreeNode In nodes
            If node.Tag IsNot Nothing AndAlso Not node.IsEditing Then node.Text = node.Tag.ToString()
            RefreshNodeTexts(node.Nodes)
        Next
    End Sub

    Public Sub ClosingView() Implements ISheetMappingView.ClosingView
        RemoveHandler CType(ViewModel, INotifyPropertyChanged).PropertyChanged, AddressOf SelectChange
    End Sub


#End Region

#Region "Control Events"

    ''' <summary>
    ''' A node with no mapping in its Tag clears both the view model selection and the grid.
    ''' SelectedMappingChanged is still raised, with a Nothing mapping.
    ''' </summary>
    Private Sub EntityMappingTreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles EntityMappingTreeView1.AfterSelect
        Dim sm As SheetMapping = Nothing

        If e.Node.Tag IsNot Nothing Then
            sm = CType(e.Node.Tag, SheetMapping)
            ViewModel.SelectedSheetMapping = sm
            MappingPropertyGrid.SelectedObject = sm
        Else
            MappingPropertyGrid.SelectedObject = Nothing
            ViewModel.SelectedSheetMapping = Nothing
        End If

        OnMappingSelected(New SheetMappingEventArgs(sm))

        ' After an add, the new node's text is switched to the bare Name, and editing starts at
        ' once so the user can name it.
        If IsAddingSheetMapping AndAlso sm IsNot Nothing Then
            EntityMappingTreeView1.SelectedNode.Text = sm.Name
            EntityMappingTreeView1.LabelEdit = True
            EntityMappingTreeView1.SelectedNode.BeginEdit()
        End If
        IsAddingSheetMapping = False

        ' The button state follows the view model's selection, not the node, so it is disabled for
        ' nodes with no mapping.
        RemoveButton.Enabled = _viewModel.SelectedSheetMapping IsNot Nothing
    End Sub

    Private Sub EntityMappingTreeView1_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles EntityMappingTreeView1.AfterLabelEdit
        ' The tree is never left to apply the typed label itself. The name goes to the mapping,
        ' and EndRenameNode then resets the text to the mapping's ToString.
        e.CancelEdit = True
        Dim sm As SheetMapping = CType(e.Node.Tag, SheetMapping)

        ' A Nothing label means the edit was cancelled, so the mapping keeps its name and the node
        ' just leaves edit mode.
        If e.Label IsNot Nothing Then
            Dim args As SheetMappingRenameEventArgs = New SheetMappingRenameEventArgs(e.Label)
            OnValidateMappingName(args)

            ' A name rejected by the ValidateMappingName handlers restarts editing at once.
            ' LabelEdit stays on until a valid name or a cancel ends the rename.
            If Not args.IsValid Then
                e.Node.BeginEdit()
                Return
            Else
                sm.Name = e.Label
            End If
        End If

        EndRenameNode(e.Node)

    End Sub

    Private Sub EntityMappingTreeView1_TextChanged(sender As Object, e As EventArgs) Handles EntityMappingTreeView1.TextChanged

    End Sub

    Private Sub EntityMappingTreeView1_KeyDown(sender As Object, e As KeyEventArgs) Handles EntityMappingTreeView1.KeyDown
        Select Case e.KeyCode
            Case Keys.Delete
                RemoveSelectedSheetMapping()
            Case Keys.F2
                RenameSelectedNode()
        End Select
    End Sub

    ''' <summary>
    ''' A double click on a mapping asks the controller to look it up: the table of a table
    ''' mapping, the name of any other.
    ''' </summary>
    Private Sub EntityMappingTreeView1_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles EntityMappingTreeView1.NodeMouseDoubleClick
        ' Nodes with no mapping raise nothing.
        If e.Node.Tag IsNot Nothing Then OnLookup(New SheetMappingEventArgs(CType(e.Node.Tag, SheetMapping)))
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        OnClose(New CloseEventArgs(True))
    End Sub

    ''' <summary>
    ''' The controller receives the selected grid item's current string and may replace
    ''' args.Address. Whatever address comes back is written into that property, and the grid is
    ''' refreshed to show it.
    ''' </summary>
    Private Sub RefEditButton_Click(sender As Object, e As EventArgs)
        Dim args As AddressEventArgs = New AddressEventArgs(CStr(MappingPropertyGrid.SelectedGridItem.Value))
        OnChangeAddress(args)
        MappingPropertyGrid.SelectedGridItem.PropertyDescriptor.SetValue(Nothing, args.Address)
        MappingPropertyGrid.Refresh()
    End Sub


    ''' <summary>
    ''' Only the view model's SelectionAddress change is handled, and only while the property grid
    ''' has focus. The new address then goes into the grid item being edited, and that item is
    ''' selected again.
    ''' </summary>
    Private Sub SelectChange(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "SelectionAddress"
                Dim c As Control = Me.ActiveControl
                If TypeOf c Is PropertyGrid Then
                    Dim GridItem As GridItem = CType(c, PropertyGrid).SelectedGridItem
                    If GridItem IsNot Nothing Then
                        GridItem.PropertyDescriptor.SetValue(Nothing, ViewModel.SelectionAddress)
                        GridItem.Select()
                    End If
                End If
        End Select
    End Sub

    Private Sub MappingPropertyGrid_SelectedGridItemChanged(sender As Object, e As SelectedGridItemChangedEventArgs) Handles MappingPropertyGrid.SelectedGridItemChanged
        ' Only items whose value is a String raise HighlightAddress, with that value passed on as
        ' is. Re-selecting the same item raises nothing.
        If e.OldSelection IsNot e.NewSelection AndAlso TypeOf e.NewSelection.Value Is String Then
            OnHighlightAddress(New AddressEventArgs(CStr(e.NewSelection.Value)))
        End If
    End Sub

#End Region

#Region "Private Methods"

    Private Sub EntityMappingTreeView1_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles EntityMappingTreeView1.NodeMouseClick
        ' The right-clicked node is made the selected node first because the add handler reads
        ' SelectedNode, not the menu's tag.
        If e.Button = MouseButtons.Right Then
            ' Select the clicked node
            Dim n As TreeNode = e.Node
            EntityMappingTreeView1.SelectedNode = n
            EntityMappingTreeView1_BuildRightClickContextMenu(n)
        End If
    End Sub

    Private Sub EntityMappingTreeView1_BuildRightClickContextMenu(ByVal currentNode As TreeNode)

        ' Each right-click builds a new menu, so the one before it is disposed.
        If _rightClickMenu IsNot Nothing Then _rightClickMenu.Dispose()
        Dim m As New ContextMenuStrip()
        _rightClickMenu = m

        If ViewModel.ChildMappingTypes IsNot Nothing AndAlso ViewModel.ChildMappingTypes.Count > 0 Then
            Dim childMenuItems As IEnumerable(Of ToolStripMenuItem) = CreateChildMappingMenuItems(ContextMenuItemType.RightClick)
            m.Items.AddRange(childMenuItems.ToArray)
        End If

        ' Rename and Delete appear only for nodes holding a mapping. They carry the node in their
        ' Tag, and the separator is added only when add items come before them.
        If currentNode.Tag IsNot Nothing Then

            If m.Items.Count > 0 Then
                m.Items.Add(New ToolStripSeparator())
            End If

            Dim renameTool As ToolStripMenuItem = CreateToolStripMenuItem("Rename", currentNode, AddressOf RenameToolStripMenuItem_Click)
            Dim removeTool As ToolStripMenuItem = CreateToolStripMenuItem("Delete", currentNode, AddressOf RemoveToolStripMenuItem_Click)
            m.Items.AddRange({renameTool, removeTool})


        End If

        m.Show(Cursor.Position)

    End Sub


    Private Enum ContextMenuItemType
        RightClick
        Popup
    End Enum

    ''' <summary>
    ''' All child add items share one enabled state taken from the view model's CanAddChildMapping.
    ''' </summary>
    Private Function CreateChildMappingMenuItems(menuType As ContextMenuItemType) As IEnumerable(Of ToolStripMenuItem)
        Return CreateAddToolStripMenuItems(menuType, ViewModel.ChildMappingTypes, AddressOf AddToolStripMenuItem_Click, ViewModel.CanAddChildMapping)
    End Function

    Private Function CreateAddToolStripMenuItems(menuType As ContextMenuItemType, mappingTypes As IEnumerable(Of MappingType), clickHandler As EventHandler, Optional enabled As Boolean = True) As IEnumerable(Of ToolStripMenuItem)
        Dim toolStripMenuItems As New List(Of ToolStripMenuItem)

        For Each mt As MappingType In mappingTypes

            ' The popup menu under the Add button uses MenuName and the right-click menu uses
            ' RightClickMenuName for the same mapping type.
            Dim mappingTypeName As String = If(menuType = ContextMenuItemType.Popup, mt.MenuName, mt.RightClickMenuName)

            Dim addTool As ToolStripMenuItem = CreateToolStripMenuItem(mappingTypeName, mt, clickHandler, enabled)

            toolStripMenuItems.Add(addTool)
        Next
        Return toolStripMenuItems

    End Function


    ''' <summary>
    ''' The Tag is a TreeNode for the rename and delete items and a MappingType for the add items,
    ''' and each click handler casts it back to that type.
    ''' </summary>
    Private Function CreateToolStripMenuItem(text As String, tag As Object, clickHandler As EventHandler, Optional enabled As Boolean = True) As ToolStripMenuItem
        Dim t As ToolStripMenuItem = New ToolStripMenuItem()
        t.Text = text
        t.Tag = tag
        t.Enabled = enabled
        If Not clickHandler Is Nothing Then
            AddHandler t.Click, clickHandler
        End If

        Return t
    End Function

    Private Sub RenameToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim toolSheet As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim treeNode As TreeNode = CType(toolSheet.Tag, TreeNode)
        BeginRenameNode(treeNode)
    End Sub

    Private Sub RenameSelectedNode()
        BeginRenameNode(EntityMappingTreeView1.SelectedNode)
    End Sub

    ''' <summary>
    ''' The node shows the bare Name while editing, because its usual text is the mapping's
    ''' ToString. LabelEdit is switched on only for this rename, so a plain click cannot start
    ''' editing.
    ''' </summary>
    Private Shared Function BeginRenameNode(node As TreeNode) As TreeNode
        Dim sm As SheetMapping = CType(node.Tag, SheetMapping)
        node.Text = sm.Name
        node.TreeView.LabelEdit = True
        node.BeginEdit()
        Return node
    End Function

    ''' <summary>
    ''' Undoes BeginRenameNode: the node shows ToString again and label editing is turned off.
    ''' </summary>
    Private Shared Sub EndRenameNode(node As TreeNode)
        Dim sm As SheetMapping = CType(node.Tag, SheetMapping)
        node.Text = sm.ToString()
        node.TreeView.LabelEdit = False
    End Sub

    Private Sub AddToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim toolSheet As ToolStripMenuItem = CType(sender, ToolStripMenuItem)

        Dim mt As MappingType = CType(toolSheet.Tag, MappingType)

        Dim parent As SheetMapping = Nothing
        Dim insertIndex As Integer = 0

        ' A child node is replaced by its parent, so adding while a child is selected makes a
        ' sibling under the same parent, and adding on a root node makes a child of it.
        Dim selectedMapping As TreeNode = If(EntityMappingTreeView1.SelectedNode.Parent, EntityMappingTreeView1.SelectedNode)

        If selectedMapping IsNot Nothing Then

            If selectedMapping.Tag IsNot Nothing Then
                parent = CType(selectedMapping.Tag, SheetMapping)
            End If

            ' Example: a selected child under a root node at index 2 that has 3 children gives
            ' that root's mapping as parent and insertIndex 2 + 3 + 1 = 6. A selected root at
            ' index 0 with no children gives 1.
            insertIndex = selectedMapping.Index + selectedMapping.Nodes.Count + 1
        End If

        IsAddingSheetMapping = True

        OnAddSheetMapping(New AddSheetMappingEventArgs(mt, parent, insertIndex))

    End Sub

    Private Sub AddToolStripMenuItem_RootClick(sender As Object, e As EventArgs)
        Dim toolSheet As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim mt As MappingType = CType(toolSheet.Tag, MappingType)

        ' Root items always go in with no parent and an index one past the root count. For
        ' example, 4 root nodes give 5.
        Dim insertIndex As Integer = EntityMappingTreeView1.Nodes.Count + 1
        IsAddingSheetMapping = True
        OnAddSheetMapping(New AddSheetMappingEventArgs(mt, Nothing, insertIndex))
    End Sub

    Private Sub AddButton_Click(sender As Object, e As EventArgs) Handles AddButton.Click
        Dim b As Button = CType(sender, Button)
        ' The popup is rebuilt on each click and the previous one is disposed.
        If _addMenu IsNot Nothing Then _addMenu.Dispose()
        Dim m As ContextMenuStrip = New ContextMenuStrip()
        _addMenu = m

        If ViewModel.RootMappingTypes IsNot Nothing Then
            Dim rootMenuItems As IEnumerable(Of ToolStripMenuItem) = CreateAddToolStripMenuItems(ContextMenuItemType.Popup, ViewModel.RootMappingTypes, AddressOf AddToolStripMenuItem_RootClick)
            m.Items.AddRange(rootMenuItems.ToArray)
        End If

        ' Child items follow the root items, behind a separator. Their handler uses the selected
        ' node, so they add under the current selection.
        If ViewModel.ChildMappingTypes IsNot Nothing AndAlso ViewModel.ChildMappingTypes.Count > 0 Then
            If m.Items.Count > 0 Then
                m.Items.Add(New ToolStripSeparator())
            End If

            Dim childMenuItems As IEnumerable(Of ToolStripMenuItem) = CreateChildMappingMenuItems(ContextMenuItemType.Popup)

            m.Items.AddRange(childMenuItems.ToArray)

        End If

        ' The button's top-left corner in screen coordinates, moved down by its height, places the
        ' menu just below the button.
        Dim p As Point = b.PointToScreen(Point.Empty)


        m.Show(New Point(p.X, p.Y + b.Height))
    End Sub

    Private Sub RemoveButton_Click(sender As Object, e As EventArgs) Handles RemoveButton.Click
        RemoveSelectedSheetMapping()

    End Sub

    Private Sub RemoveSelectedSheetMapping()
        Dim selectedNode As TreeNode = EntityMappingTreeView1.SelectedNode

        ' Only a node holding a mapping can be removed. The confirmation is asked once, for this
        ' node.
        If selectedNode IsNot Nothing AndAlso selectedNode.Tag IsNot Nothing Then
            RemoveSheetMapping(selectedNode, True)
            UpdateProperyGrid()
        End If
    End Sub

    ''' <summary>
    ''' The tree itself is not changed here. This only reacts when the RemoveMapping handlers have
    ''' left it empty, by clearing the selection, the grid and the Remove button.
    ''' </summary>
    Private Sub UpdateProperyGrid()
        If EntityMappingTreeView1.Nodes.Count = 0 Then
            ViewModel.SelectedSheetMapping = Nothing
            MappingPropertyGrid.SelectedObject = Nothing
            RemoveButton.Enabled = False
        End If
    End Sub

    Private Sub RemoveToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim toolSheet As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim n As TreeNode = CType(toolSheet.Tag, TreeNode)

        RemoveSheetMapping(n, True)
        UpdateProperyGrid()
    End Sub

    ''' <summary>
    ''' Raises RemoveMapping for this node first and then for each descendant, depth first. Only the
    ''' outer call can prompt, and recursive calls pass False so children are removed without asking
    ''' again. A node with no mapping raises nothing, but its children are still visited.
    ''' </summary>
    Private Sub RemoveSheetMapping(treeNode As TreeNode, Optional showConfirmation As Boolean = False)
        Dim removeEntity As Boolean = True

        If showConfirmation Then
            removeEntity = MessageBox.Show(String.Format("Are you sure you want to delete '{0}'?", treeNode.Text),
                                                  "Delete Mapping",
                                                  MessageBoxButtons.YesNo,
                                                  MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Yes
        End If

        If removeEntity Then

            If treeNode.Tag IsNot Nothing Then
                Dim sm As SheetMapping = CType(treeNode.Tag, SheetMapping)
                OnRemoveSheetMapping(New SheetMappingEventArgs(sm))
            End If

            For Each childNode As TreeNode In treeNode.Nodes
                RemoveSheetMapping(childNode, False)
            Next
        End If
    End Sub

    ''' <summary>
    ''' ValidateMappings is raised when the control loads.
    ''' </summary>
    Private Sub SheetMappingUserControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        OnValidateMappings(New EventArgs())
    End Sub

    ''' <summary>
    ''' The menus are created in code rather than by the designer, so they are disposed here.
    ''' </summary>
    Private Sub SheetMappingUserControl_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        If _rightClickMenu IsNot Nothing Then _rightClickMenu.Dispose()
        If _addMenu IsNot Nothing Then _addMenu.Dispose()
    End Sub

    Private Sub MappingPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles MappingPropertyGrid.PropertyValueChanged
        ' Editing a property can change the mapping's ToString, so the selected node's text is
        ' refreshed from it.
        Dim n As TreeNode = EntityMappingTreeView1.SelectedNode
        If n IsNot Nothing Then
            Dim sm As SheetMapping = CType(EntityMappingTreeView1.SelectedNode.Tag, SheetMapping)
            n.Text = sm.ToString
        End If
    End Sub
#End Region


#Region "Interface"

    Public Event ChangeAddress(sender As Object, e As AddressEventArgs) Implements ISheetMappingView.ChangeAddress
    Public Event HighlightAddress(sender As Object, e As AddressEventArgs) Implements ISheetMappingView.HighlightAddress
    Public Event Lookup(sender As Object, e As SheetMappingEventArgs) Implements ISheetMappingView.Lookup
    Public Event AddMapping(sender As Object, e As AddSheetMappingEventArgs) Implements ISheetMappingView.AddMapping
    Public Event Close(sender As Object, e As CloseEventArgs) Implements ISheetMappingView.Close
    Public Event SelectedMappingChanged(sender As Object, e As SheetMappingEventArgs) Implements ISheetMappingView.SelectedMappingChanged
    Public Event RemoveMapping(sender As Object, e As SheetMappingEventArgs) Implements ISheetMappingView.RemoveMapping
    Public Event ValidateMappings(sender As Object, e As EventArgs) Implements ISheetMappingView.ValidateMappings
    Public Event ValidateMappingName(sender As Object, e As SheetMappingRenameEventArgs) Implements ISheetMappingView.ValidateMappingName


    ''' <summary>
    ''' The On methods are overridable and raise their event with this control as the sender, so a
    ''' subclass can add to or replace how each event is raised.
    ''' </summary>
    Protected Overridable Sub OnChangeAddress(e As AddressEventArgs)
        RaiseEvent ChangeAddress(Me, e)
    End Sub

    Protected Overridable Sub OnHighlightAddress(e As AddressEventArgs)
        RaiseEvent HighlightAddress(Me, e)
    End Sub

    Protected Overridable Sub OnLookup(e As SheetMappingEventArgs)
        RaiseEvent Lookup(Me, e)
    End Sub

    Protected Overridable Sub OnAddSheetMapping(e As AddSheetMappingEventArgs)
        RaiseEvent AddMapping(Me, e)
    End Sub

    Protected Overridable Sub OnClose(e As CloseEventArgs)
        RaiseEvent Close(Me, e)
    End Sub

    Protected Overridable Sub OnMappingSelected(e As SheetMappingEventArgs)
        RaiseEvent SelectedMappingChanged(Me, e)
    End Sub

    Protected Overridable Sub OnRemoveSheetMapping(e As SheetMappingEventArgs)
        RaiseEvent RemoveMapping(Me, e)
    End Sub

    Protected Overridable Sub OnValidateMappings(e As EventArgs)
        RaiseEvent ValidateMappings(Me, e)
    End Sub

    Protected Overridable Sub OnValidateMappingName(e As SheetMappingRenameEventArgs)
        RaiseEvent ValidateMappingName(Me, e)
    End Sub

    ''' <summary>
    ''' Returns Nothing until InitialiseView has run.
    ''' </summary>
    Public ReadOnly Property ViewModel As ISheetMappingViewModel Implements ISheetMappingView.ViewModel
        Get
            Return _viewModel
        End Get
    End Property

#End Region

End Class
