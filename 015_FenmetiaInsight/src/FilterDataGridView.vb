' Shows filter items in the query grid and binds them as a BindingList(Of FilterItem) instead of
' the base grid's BindingList(Of QueryItem). Items come in through DataItems, which stores them,
' rebuilds the binding list and keeps a cloned copy in OriginalFilterItems. On a drop, OnDragDrop
' first rejects columns that match BannedFilterItems. It then turns the dropped data into a
' FilterItem, either a fresh copy or the moved item itself, and hands it to the base
' AddDragDroppedItem.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight

    Friend Class FilterDataGridView
        Inherits QueryDataGridView

        ''' <summary>
        ''' Matched in OnDragDrop by table-path suffix and column name, ignoring case; it must be
        ''' assigned before any drop, because it is enumerated there.
        ''' </summary>
        Friend Property BannedFilterItems As ICollection(Of FilterItem)
        Friend Property OriginalFilterItems As FilterItemCollection 

        ''' <summary>
        ''' Its names are passed on when building a unique column alias, so it must be set before
        ''' any item is dropped.
        ''' </summary>
        Friend Property Parameters As IEnumerable(Of IParameter)

        Friend Property DataItems As IEnumerable(Of FilterItem)
            Get
                ' Cast throws on enumeration if QueryItems holds anything that is not a
                ' FilterItem.
                Return Me.QueryItems.Cast(Of FilterItem)()
            End Get
            Set 
                ' Note: If you try to assign the BindingList directly to the DataSource, then it will
                ' always be cast to a BindingList(Of FilterItem) and cause an exception on load.
                ' You need to call this function or pass a list object.
                If TypeOf value Is FilterItemCollection Then
                    Me.QueryItems = CType(value, FilterItemCollection)
                Else
                    Me.QueryItems = value
                End If
                
                ' The grid edits this new list and not QueryItems, so later changes are read back
                ' through GetDataItems.
                BindingSource.DataSource = GetBindingList()
                DataSource = BindingSource
                
                ' Save a copy of the original list so that the banned filter logic won't be affected
                OriginalFilterItems = New FilterItemCollection(value).Clone

            End Set
        End Property
        
        ''' <summary>
        ''' Copies the base list into a BindingList(Of FilterItem), because GetDataItems casts the
        ''' data source back to exactly that type.
        ''' </summary>
        Protected Shadows Function GetBindingList() As BindingList(Of FilterItem)
            Dim list = MyBase.GetBindingList().Cast(Of FilterItem)()
            Return New BindingList(Of FilterItem)(list.ToList())
        End Function
        
        Friend Shadows Function GetDataItems() As IEnumerable(Of FilterItem)
        
            ' Shadows the base version, whose cast to BindingList(Of QueryItem) would fail here:
            ' generic BindingList types are not interchangeable.
            Dim list As BindingList(Of FilterItem) = CType(BindingSource.DataSource, BindingList(Of FilterItem))
            Return list.ToList()
            
        End Function
        
        Friend Overrides Function GetQueryItemColumnAlias(queryItem As QueryItem) As String 
            
            Dim items As New QueryItemCollection(Of FilterItem)(Me.BindingSource.List.Cast(Of FilterItem))
            Return items.GetUniqueColumnAlias(queryItem, Parameters.Select(Function(p) p.Name))
            
        End Function

        Protected Overrides Sub OnDragDrop(e As DragEventArgs)

            Dim newQueryItem As QueryItem = Nothing
            Dim index As Integer = -1
            ' Only the first format the data object offers is read.
            Dim data = e.Data.GetData(e.Data.GetFormats()(0))
            newQueryItem = CType(data, QueryItem)

            ' Handle check for banned filter items here.
            If BannedFilterItems.Any(Function (item) newQueryItem.TablePathStr.EndsWith(item.TablePathStr, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                   item.Column.Name.Equals(newQueryItem.Column.Name, StringComparison.OrdinalIgnoreCase))
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Filter_By_Selected_Column"))
                Exit Sub
            End If

            Dim newFilterItem As FilterItem = Nothing
            If TypeOf data Is FilterItem
                newFilterItem = CType(data, FilterItem)
                ' Ctrl-drag gives Copy, so a new FilterItem with its own alias is added and the
                ' original stays where it is.
                If e.Effect = DragDropEffects.Copy Then
                    Dim columnAlias As String = GetQueryItemColumnAlias(newQueryItem)
                    newFilterItem = New FilterItem(newFilterItem.Column, columnAlias, newFilterItem.Path, newFilterItem.FilterOperation)
                Else
                    index = BindingSource.IndexOf(data)
                    ' Removing the row shifts later rows up by one. Dragging row 2 onto row 5
                    ' therefore makes the target row 4.
                    If MouseOverIndex > index Then
                        MouseOverIndex = MouseOverIndex - 1
                    End If
                    BindingSource.Remove(data)
                    ' Tells the base OnMouseMove that the move already removed the item, so it
                    ' must not remove it again after DoDragDrop returns Move.
                    _removeItem = False
                End If
            ElseIf TypeOf data Is QueryItem
                Dim columnAlias As String = GetQueryItemColumnAlias(newQueryItem)
                newFilterItem = New FilterItem(newQueryItem.Column, columnAlias, newQueryItem.Path)
            End If

            If newFilterItem IsNot Nothing Then AddDragDroppedItem(newFilterItem)

            ' Clears the drop marker row once the item is placed.
            MouseOverIndex = DEFAULT_INDEX
            MyBase.OnDragDrop(e)

        End Sub

        Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As DataGridViewDataErrorEventArgs)
            MyBase.OnDataError(displayErrorDialogIfNoHandler, e)
        End Sub

    End Class
End Namespace
