' Grid of sort (order-by) items bound through a BindingSource, loaded by assigning DataItems and
' read back through GetDataItems. Dragging a row inside the grid reorders it, while dropping
' another query item turns it into a new SortItem. A drop is refused with a message if the item is
' already listed or is not in AllowedItems. When a drop is refused, a row that was dragged within
' the grid goes back to its old index. SetDragDropEffect decides whether a drag copies or moves
' before OnDragDrop runs.
Imports Fenmetia.Insight.Configuration
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Fenmetia.Insight.XDIF.Diagnostics

Namespace Fenmetia.Insight

    Friend Class SortDataGridView
        Inherits QueryDataGridView

        ''' <summary>
        ''' Nothing means every column may be sorted on. Otherwise a dropped item must match an
        ''' entry of this list.
        ''' </summary>
        Private _AllowedItems As BindingSource
        ''' <summary>
        ''' Snapshot taken each time DataItems is set, built by cloning a new collection made from
        ''' the assigned items.
        ''' </summary>
        Private _OriginalSortItems As SortItemCollection

        Friend Property AllowedItems As BindingSource
            Get
                Return _AllowedItems
            End Get
            Set(ByVal value As BindingSource)
                _AllowedItems = value
            End Set
        End Property

        Friend Property OriginalSortItems As SortItemCollection
            Get
                Return _OriginalSortItems
            End Get
            Set(ByVal value As SortItemCollection)
                _OriginalSortItems = value
            End Set
        End Property

        Friend Overloads Property DataItems As IEnumerable(Of SortItem)
            Get
                Return QueryItems.Cast(Of SortItem)()
            End Get
            Set(ByVal value As IEnumerable(Of SortItem))
                ' QueryItems must be set before GetBindingList runs, because the binding list is
                ' built from the base class's items.
                QueryItems = value
                BindingSource.DataSource = GetBindingList()
                DataSource = BindingSource

                OriginalSortItems = CType(New SortItemCollection(value).Clone, SortItemCollection)
            End Set
        End Property

        Protected Overloads Function GetBindingList() As BindingList(Of SortItem)
            ' Cast throws if any base item is not a SortItem, so this grid only works with sort
            ' items.
            Return New BindingList(Of SortItem)(MyBase.GetBindingList.Cast(Of SortItem).ToList)
        End Function

        Friend Overloads Function GetDataItems() As IEnumerable(Of SortItem)
            ' Assumes the data source is the BindingList(Of SortItem) set by DataItems. ToList
            ' returns a separate list in the grid's current row order.
            Return CType(BindingSource.DataSource, BindingList(Of SortItem)).ToList
        End Function

        Private Function CanSortByItem(ByVal item As QueryItem) As Boolean
            If AllowedItems Is Nothing Then
                Return True
            End If

            ' Matching uses the same comparer settings as the duplicate check in OnDragDrop.
            Return New QueryItemCollection(Of QueryItem)(AllowedItems.List.Cast(Of QueryItem)).Contains(item, New QueryItemComparer(False, True, False))
        End Function

        Protected Overrides Sub SetDragDropEffect(ByVal e As System.Windows.Forms.DragEventArgs)
            MyBase.SetDragDropEffect(e)

            Dim item As QueryItem = GetQueryItem(e.Data)

            If TypeOf item Is SelectItem Then
                ' Only a SelectItem that is the same object as one in AllowedItems is switched to
                ' Copy, so it stays in its source list.
                If e.Effect = DragDropEffects.Move AndAlso AllowedItems IsNot Nothing AndAlso AllowedItems.List.Cast(Of QueryItem).Any(Function(i) ReferenceEquals(i, item)) Then
                    'You can never remove objects from the Sort Grid...
                    e.Effect = DragDropEffects.Copy
                End If
            ElseIf TypeOf item Is SortItem Then
                ' Sort items dragged within this grid are always reordered, never copied.
                e.Effect = DragDropEffects.Move
            End If
        End Sub

        Protected Overrides Sub OnDragDrop(ByVal e As System.Windows.Forms.DragEventArgs)
            ' Only the data of the first listed format is read.
            Dim dataObject As Object = e.Data.GetData(e.Data.GetFormats()(0))
            Dim sortItem As SortItem = Nothing
            Dim originalIndex As Integer = -1

            If TypeOf dataObject Is SortItem Then
                sortItem = CType(dataObject, SortItem)

                Dim index As Integer = BindingSource.IndexOf(dataObject)
                originalIndex = index
                ' Removing the row shifts later rows up. For example, dragging index 1 over index
                ' 4 gives a target of 3 after the removal.
                If MouseOverIndex > index Then
                    MouseOverIndex -= 1
                End If

                ' The row is removed before the duplicate check so that it does not match itself.
                BindingSource.Remove(dataObject)
                _removeItem = False
            ElseIf TypeOf dataObject Is QueryItem Then
                Dim qi As QueryItem = CType(dataObject, QueryItem)

                ' A plain query item becomes a new SortItem whose column carries the alias this
                ' grid uses for it.
                Dim dbCol As DBColumn = New DBColumn(qi.Column, GetQueryItemColumnAlias(qi), qi.Column.Table)
                sortItem = New SortItem(dbCol, qi.Path)
            End If

            If sortItem IsNot Nothing Then
                Dim errorMessage As String = String.Format("Unable to add column '{0}' to Order Columns", sortItem.ColumnAlias) & vbNewLine & vbNewLine

                If Not New SortItemCollection(GetDataItems()).Contains(sortItem, New QueryItemComparer(False, True, False)) Then
                    If CanSortByItem(sortItem) Then
                        If MouseOverType = DataGridViewHitTestType.ColumnHeader Then
                            'If the mouse is over the column header then we just want
                            'to insert the column at the head of the list.
                            'The MouseOverIndex does not work because this is called
                            'from the parent class to the Grid that is actually being
                            'drug and dropped on - not the one that we are dragging
                            'and dropping from and we have no way of referencing that.

                            'Insert at head of list.
                            BindingSource.Insert(0, sortItem)
                        ElseIf MouseOverIndex < 0 Then
                            ' A negative index means no row is under the pointer, so the item is
                            ' appended and becomes current.
                            BindingSource.Add(sortItem)
                            BindingSource.MoveLast()
                        Else
                            ' The new row also becomes the current row.
                            BindingSource.Insert(MouseOverIndex, sortItem)
                            BindingSource.Position = MouseOverIndex
                        End If
                    Else
                        XDIFMsgBox.ShowMsg(errorMessage & ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Order_By_Column_Not_Selected"))
                        ' A dragged row that is rejected goes back to the index it had before
                        ' removal. Newly dropped items have -1 here and are skipped.
                        If originalIndex >= 0 Then
                            BindingSource.Insert(originalIndex, sortItem)
                        End If
                        e.Effect = DragDropEffects.None
                    End If
                Else
                    XDIFMsgBox.ShowMsg(errorMessage & ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Order_By_Column_Already_Ordered_By"))
                    e.Effect = DragDropEffects.None
                End If
            End If

            ' The hover index is reset so that a stale position cannot affect the next drop.
            MouseOverIndex = -1

            MyBase.OnDragDrop(e)
        End Sub

    End Class

End Namespace
