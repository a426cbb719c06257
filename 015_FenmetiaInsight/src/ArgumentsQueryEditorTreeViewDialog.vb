Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Edits the query of a list or table (ArgumentsDialog's Query Editor, a list's Edit Columns):
    ''' the tree holds the query's table, its columns and its relationships from the connection's
    ''' data model; its columns are dragged into the columns, sort and filter grids. Rows are moved
    ''' by dragging or with the buttons and removed with Delete; a double-click on a sort or filter
    ''' row edits its order or its name and operator. OK writes them back to SettingsAndValues;
    ''' Cancel leaves it as it was.
    ''' </summary>
    Friend Class ArgumentsQueryEditorTreeViewDialog
        Inherits Form

        ''' <summary>
        ''' Holds the query's table as the root, with column and relationship nodes below it; only
        ''' column nodes start a drag (see Tree_ItemDrag).
        ''' </summary>
        Private ReadOnly _tree As New TreeView With {.Dock = DockStyle.Fill, .ShowNodeToolTips = True}
        ''' <summary>
        ''' Unlike the sort and filter grids, this grid is not read-only. With AutoGenerateColumns
        ''' off, only the columns added in the constructor show, and AllowDrop lets it take the
        ''' SelectItem that a tree drag carries.
        ''' </summary>
        Private ReadOnly _selectGrid As New SelectDataGridView With {.Dock = DockStyle.Fill, .AllowDrop = True, .AutoGenerateColumns = False}
        ''' <summary>
        ''' Read-only, so a sort row's order changes only through the double-click dialog, never by
        ''' typing in the cell.
        ''' </summary>
        Private ReadOnly _sortGrid As New SortDataGridView With {.Dock = DockStyle.Fill, .AllowDrop = True, .AutoGenerateColumns = False, .ReadOnly = True}
        ''' <summary>
        ''' Read-only as well, so a filter's name and operator change only through
        ''' FilterGrid_CellDoubleClick.
        ''' </summary>
        Private ReadOnly _filterGrid As New FilterDataGridView With {.Dock = DockStyle.Fill, .AllowDrop = True, .AutoGenerateColumns = False, .ReadOnly = True}

        Public Sub New()
            ' DataPropertyName binds each column to the property of that name on the bound item,
            ' here ColumnAlias.
            _selectGrid.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "ColumnAlias", .HeaderText = "Column", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            _sortGrid.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "ColumnAlias", .HeaderText = "Column", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            _sortGrid.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "Sort", .HeaderText = "Order"})
            _filterGrid.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "ColumnAlias", .HeaderText = "Name", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            _filterGrid.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "FilterOperation", .HeaderText = "Operator"})

            Dim grids As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6}
            For Each part In {New Label With {.Text = "Columns"}, _selectGrid, New Label With {.Text = "Sort by"}, _sortGrid, New Label With {.Text = "Filters"}, _filterGrid}
                If TypeOf part Is Label Then
                    ' Label rows size to their label, and each grid row takes 33 percent, so the
                    ' three grids share the height that is left about equally.
                    part.Height = 18
                    grids.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                Else
                    grids.RowStyles.Add(New RowStyle(SizeType.Percent, 33))
                End If
                part.Dock = DockStyle.Fill
                grids.Controls.Add(part)
            Next
            Dim split As New SplitContainer With {.Dock = DockStyle.Fill}
            split.Panel1.Controls.Add(_tree)
            split.Panel2.Controls.Add(grids)

            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim upButton As New Button With {.Text = "Up"}
            Dim downButton As New Button With {.Text = "Down"}
            Dim deleteButton As New Button With {.Text = "Delete"}
            ' With right-to-left flow, the first control added sits rightmost: Cancel, then OK,
            ' Delete, Down, and Up at the left.
            buttons.Controls.AddRange({cancelButton, okButton, deleteButton, downButton, upButton})
            ' Up, Down and Delete act on the grid entered last. Clicking a button does not change
            ' _activeGrid, because only a grid's Enter event sets it.
            AddHandler upButton.Click, Sub(s, e) ActiveGrid().MoveCurrentItem(QueryDataGridViewDirection.Up)
            AddHandler downButton.Click, Sub(s, e) ActiveGrid().MoveCurrentItem(QueryDataGridViewDirection.Down)
            AddHandler deleteButton.Click, Sub(s, e) ActiveGrid().DeleteCurrentItem()
            AddHandler _tree.ItemDrag, AddressOf Tree_ItemDrag
            AddHandler _sortGrid.CellDoubleClick, AddressOf SortGrid_CellDoubleClick
            AddHandler _filterGrid.CellDoubleClick, AddressOf FilterGrid_CellDoubleClick
            ' Entering a grid, by click or by tab, makes it the target of Up, Down and Delete.
            AddHandler _selectGrid.Enter, Sub(s, e) _activeGrid = _selectGrid
            AddHandler _sortGrid.Enter, Sub(s, e) _activeGrid = _sortGrid
            AddHandler _filterGrid.Enter, Sub(s, e) _activeGrid = _filterGrid

            Controls.Add(split)
            ' The button bar is added after the split, so it is docked first and the fill-docked
            ' split takes only the space above it.
            Controls.Add(buttons)
            ' Enter presses OK. Both buttons set DialogResult, so either one closes the form, and
            ' OnFormClosing decides whether to write back.
            AcceptButton = okButton
            Me.CancelButton = cancelButton
            FormBorderStyle = FormBorderStyle.Sizable
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(640, 520)
            Text = "Query Editor"
        End Sub

        ''' <summary>
        ''' Set by the caller before the dialog shows. OnLoad reads Connection, XDIFObject and
        ''' SettingsAndValues. SettingsAndValues must not be Nothing, because OnLoad and
        ''' OnFormClosing use it without a check.
        ''' </summary>
        Friend Property Connection As Connection
        Friend Property SettingsAndValues As ArgumentsDialogValues
        Friend Property XDIFObject As XDIFObjectBase
        Friend Property ObjectType As XDIFObjectType
        Friend Property AdditionalListSettings As Dictionary(Of List, ArgumentsDialogValues)

        Private _activeGrid As QueryDataGridView

        ''' <summary>
        ''' The grid last entered; the columns grid before any.
        ''' </summary>
        Private Function ActiveGrid() As QueryDataGridView
            Return If(_activeGrid, _selectGrid)
        End Function

        Protected Overrides Sub OnLoad(e As EventArgs)
            If XDIFObject IsNot Nothing Then Text = "Query Editor - " & XDIFObject.DisplayName
            ' With no connection, no model or no result query text, table stays Nothing and the
            ' tree is left empty, so nothing can be dragged; the grids still load.
            Dim model = Connection?.GetDBModel()
            Dim table = If(model Is Nothing OrElse XDIFObject?.ResultQueryText Is Nothing, Nothing, model.GetTableFromCommandText(XDIFObject.ResultQueryText, 0))
            If table IsNot Nothing Then
                ' The root gets the table's relationships so that relationship nodes can lead on
                ' to other tables; Expand shows its children at once.
                Dim root As New TableTreeNode(table, True, Nothing, table.GetRelationships())
                root.Expand()
                _tree.Nodes.Add(root)
            End If

            ' A missing collection becomes an empty one, so each grid always has a list to bind
            ' to.
            _selectGrid.DataItems = If(SettingsAndValues.SelectItems, New SelectItemCollection())
            ' Set after the columns grid is loaded, so the sort grid's allowed items are the
            ' columns the query selects.
            _sortGrid.AllowedItems = _selectGrid.Items
            _sortGrid.DataItems = If(SettingsAndValues.SortItems, New SortItemCollection())
            _filterGrid.Parameters = If(XDIFObject?.Parameters, Enumerable.Empty(Of IParameter)())
            _filterGrid.BannedFilterItems = New List(Of FilterItem)
            _filterGrid.DataItems = If(SettingsAndValues.FilterItems, New FilterItemCollection())
            ' The base call raises Load after the grids are filled, so Load handlers see the
            ' loaded data.
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>
        ''' A column dragged from the tree goes as a SelectItem whose path is the tables above it:
        ''' the query's table, then the table a relationship leads to.
        ''' </summary>
        Private Sub Tree_ItemDrag(sender As Object, e As ItemDragEventArgs)
            Dim node = TryCast(e.Item, ColumnTreeNode)
            If node Is Nothing Then Return
            Dim path As New List(Of IDBTable)
            Dim parent = node.Parent
            ' Walks up to the root, inserting at the front so the root's table comes first. For
            ' example, a column below a relationship to table B, under root table A, gives the
            ' path [A, B]; other node kinds add nothing.
            While parent IsNot Nothing
                If TypeOf parent Is TableTreeNode Then
                    path.Insert(0, DirectCast(parent, TableTreeNode).Table)
                ElseIf TypeOf parent Is RelationshipTreeNode Then
                    path.Insert(0, DirectCast(parent, RelationshipTreeNode).Relationship.GetToDBTable())
                End If
                parent = parent.Parent
            End While
            ' The drop target may take the item as a copy or as a move.
            _tree.DoDragDrop(New SelectItem(CType(node.Column, DBColumn), path), DragDropEffects.Copy Or DragDropEffects.Move)
        End Sub

        Private Sub SortGrid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            ' A double-click on the header row has RowIndex -1.
            If e.RowIndex < 0 Then Return
            Dim item = CType(_sortGrid.Rows(e.RowIndex).DataBoundItem, SortItem)
            ' The edit dialog opens at the mouse pointer, showing the row's current order.
            Using edit As New EditSortItemDialog(Cursor.Position, item.Sort)
                If edit.ShowDialog(Me) = DialogResult.OK Then
                    item.Sort = edit.Sort
                    ' The item was changed directly rather than through the grid, so Refresh
                    ' repaints the row to show the new value.
                    _sortGrid.Refresh()
                End If
            End Using
        End Sub

        Private Sub FilterGrid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 Then Return
            Dim item = CType(_filterGrid.Rows(e.RowIndex).DataBoundItem, FilterItem)
            Using edit As New EditFilterItemDialog(Cursor.Position, item.ColumnAlias, item.FilterOperation)
                If edit.ShowDialog(Me) = DialogResult.OK Then
                    ' A confirmed edit replaces both the column name and the operator on the same
                    ' FilterItem.
                    item.ColumnAlias = edit.ColumnName
                    item.FilterOperation = edit.Type
                    _filterGrid.Refresh()
                End If
            End Using
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only OK writes back; Cancel, Escape or the title bar's close button leave
            ' SettingsAndValues as it was.
            If DialogResult = DialogResult.OK Then
                ' All three collections are built from the grids' current items and written in one
                ' call.
                SettingsAndValues.SetQueryItems(New SelectItemCollection(_selectGrid.GetDataItems()),
                                                New SortItemCollection(_sortGrid.GetDataItems()),
                                                New FilterItemCollection(_filterGrid.GetDataItems()))
            End If
            MyBase.OnFormClosing(e)
        End Sub

    End Class
End Namespace
