' Base grid for lists of query items that can be reordered or copied by drag and drop. It is bound
' through a BindingSource that holds a copy of QueryItems made by GetBindingList. A left press
' records the position, and OnMouseMove starts DoDragDrop once the cursor moves past
' DRAGLINE_WIDTH. While dragging, OnDragOver records the hovered row in MouseOverIndex and
' MouseOverType; OnCellPainting uses these to draw an insert line and AddDragDroppedItem uses them
' to pick the insert position. When the drag ends with Move, the source removes the dragged item
' unless the drop handler cleared _removeItem.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration


Namespace Fenmetia.Insight
    Friend MustInherit Class QueryDataGridView
        Inherits DataGridView

        Friend Const DEFAULT_INDEX As Integer = -1
        
        ''' <summary>
        ''' Bit values as found in DragEventArgs.KeyState; SetDragDropEffect tests only the Control
        ''' bit.
        ''' </summary>
        <Flags()>
        Public Enum KeyState
            LButton = 1
            RButton = 2
            Shift = 4
            Control = 8
            MButton = 16
            Alt = 32
        End Enum

        ''' <summary>
        ''' Pixels the cursor must travel on either axis, after a left press, before a drag starts.
        ''' </summary>
        Const DRAGLINE_WIDTH = 4
        
        Private _enableDragDrop As Boolean
        Private _mousePosition As Point

        Private _MouseOverIndex As Integer 
        ''' <summary>
        ''' Row under the cursor during a drag; negative values mean no data row.
        ''' </summary>
        Friend Property MouseOverIndex As Integer
         
            Get
                Return _MouseOverIndex 
            End Get
            Set
                _MouseOverIndex = Value 
            End Set
        End Property

        Private _MouseOverType As DataGridViewHitTestType 
        Friend Property MouseOverType As DataGridViewHitTestType
         
            Get
                Return _MouseOverType 
            End Get
            Set
                _MouseOverType = Value 
            End Set
        End Property

        ''' <summary>
        ''' True by default. A drop handler sets it False when it has already removed the moved item
        ''' itself, and it is reset to True after each drag.
        ''' </summary>
        Friend _removeItem As Boolean
        Protected ReadOnly BindingSource As New BindingSource

        Private _QueryItems As IEnumerable(Of QueryItem) 
        Friend Property QueryItems As IEnumerable(Of QueryItem)
         
            Get
                Return _QueryItems 
            End Get
            Set
                _QueryItems = Value 
            End Set
        End Property

        Protected Sub New()
            _enableDragDrop = False
            MouseOverIndex = DEFAULT_INDEX
            MouseOverType = DataGridViewHitTestType.None
            _removeItem = True
        End Sub


        ''' <summary>
        ''' The base handler is skipped only for a left Ctrl+click on a data cell that is already
        ''' selected, so the selection is left as it is for a Ctrl-drag (copy).
        ''' </summary>
        Protected Overrides Sub OnCellMouseDown(e As DataGridViewCellMouseEventArgs)
            If Not e.Button.Equals(MouseButtons.Left) OrElse Not My.Computer.Keyboard.CtrlKeyDown OrElse 
            Not (e.ColumnIndex > QueryDataGridView.DEFAULT_INDEX And e.RowIndex > QueryDataGridView.DEFAULT_INDEX) OrElse 
            Not Me(e.ColumnIndex, e.RowIndex).Selected Then
                MyBase.OnCellMouseDown(e)
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            ' Only the left button arms dragging, but the press position is recorded for any
            ' button.
            If e.Button = MouseButtons.Left Then
                _enableDragDrop = True
            End If
            _mousePosition = e.Location
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                _enableDragDrop = False
                Me.BorderStyle = BorderStyle.FixedSingle
            End If
            MyBase.OnMouseUp(e)
        End Sub

        ''' <summary>
        ''' Example: pressed at (10,10), moving to (15,10) returns True because 15 &gt; 14; moving
        ''' to (14,13) stays within the band and returns False.
        ''' </summary>
        Private Function EnterDragMode(currentMousePosition As Point) As Boolean
            Dim result As Boolean = False
            If currentMousePosition.Y > _mousePosition.Y + DRAGLINE_WIDTH Or 
                currentMousePosition.Y < _mousePosition.Y - DRAGLINE_WIDTH Then
                result = True
            ElseIf currentMousePosition.X > _mousePosition.X + DRAGLINE_WIDTH Or 
                    currentMousePosition.X < _mousePosition.X - DRAGLINE_WIDTH Then
                result = True
            End If
            Return result
        End Function

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)

            ' start Drag when the mouse has moved at least the DRAGLINE_WIDTH in any direction.
            If _enableDragDrop Then
                If EnterDragMode(e.Location) Then
                    ' The base mouse-down has already made the clicked row current, so that is the
                    ' item that gets dragged.
                    Dim data = Me.BindingSource.Current
                    If Not data Is Nothing Then
                        MouseOverIndex = Me.BindingSource.Position
                        ' DoDragDrop does not return until the drop ends, and it returns the
                        ' effect the target chose.
                        Dim result As DragDropEffects = DoDragDrop(data, DragDropEffects.Copy Or DragDropEffects.Move)
                        If (result And DragDropEffects.Move) = DragDropEffects.Move Then
                            If _removeItem Then
                                Me.BindingSource.Remove(data)
                            End If
                        End If
                        ' Disarms after one drag, so a single press starts at most one drag.
                        _removeItem = True
                        _enableDragDrop = False
                    End If
                End If
            End If
            ' A zero button value means no button is held; this restores the border that
            ' OnDragOver set to 3D.
            If Not Me.BorderStyle = BorderStyle.FixedSingle AndAlso e.Button = 0 Then
                Me.BorderStyle = BorderStyle.FixedSingle
            End If
            MyBase.OnMouseMove(e)
        End Sub
        
         ''' <remarks>
         ''' Sets a border over the selected drop cell.
         ''' </remarks>
        Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
            ' Draws a 4-pixel line along the top of every cell in the hovered row, marking where
            ' an item would be inserted.
            If e.RowIndex = MouseOverIndex Then
                Dim pen As New Pen(Brushes.Black, 4)
                e.Graphics.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Top - 1, e.CellBounds.Right, e.CellBounds.Top - 1)
                pen.Dispose()
            End If
            MyBase.OnCellPainting(e)
        End Sub

        Protected Overrides Sub OnDragLeave(e As EventArgs)
            Me.BorderStyle = BorderStyle.FixedSingle
            ' Column-header cells paint with row index -1, so -2 matches no painted row.
            MouseOverIndex = -2 ' reset index to default to make sure the border is no longer displayed.
            Invalidate()
            MyBase.OnDragLeave(e)
        End Sub

        ''' <summary>
        ''' Returning Nothing for data that is not a QueryItem, or that is skipped or a function,
        ''' makes OnDragOver refuse the drop.
        ''' </summary>
        Protected Overridable Function GetQueryItem(data As IDataObject) As QueryItem

            Dim item As QueryItem
            Dim queryItem As QueryItem = TryCast(data.GetData(data.GetFormats()(0)), QueryItem)

            If queryItem Is Nothing OrElse queryItem.IsSkipped OrElse queryItem.IsFunction Then
                item = Nothing
            Else
                item = queryItem
            End If
            Return item

        End Function

        ''' <summary>
        ''' Ctrl held gives Copy; otherwise the drag is a Move.
        ''' </summary>
        Protected Overridable Sub SetDragDropEffect(e As DragEventArgs)
           
            If (e.KeyState And KeyState.Control) = KeyState.Control Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.Move
            End If

        End Sub

        Protected Overrides Sub OnDragOver(e As DragEventArgs)
            
            ' Starts at None so that rejected data cannot be dropped.
            e.Effect = DragDropEffects.None

            If GetQueryItem(e.Data) IsNot Nothing Then

                SetDragDropEffect(e)

                ' Find out the exact cell on drop.
                Dim hitTestInfo As HitTestInfo = HitTest(PointToClient(New Point(e.X, e.Y)).X, PointToClient(New Point(e.X, e.Y)).Y)

                MouseOverType = hitTestInfo.Type

                ' Set index to draw line at the correct location.
                If MouseOverIndex <> hitTestInfo.RowIndex Then
                    MouseOverIndex = hitTestInfo.RowIndex
                    Invalidate()
                End If

                Me.BorderStyle = BorderStyle.Fixed3D

                AutoScroll()

            End If

            MyBase.OnDragOver(e)

        End Sub

        ''' <summary>
        ''' Scrolls one row per drag-over call when the cursor is near the top or bottom edge.
        ''' Example: with a 23-pixel header, y &lt; 28 scrolls up; with a 200-pixel grid, y &gt; 195
        ''' scrolls down.
        ''' </summary>
        Protected Sub AutoScroll()
            
            ' FirstDisplayedScrollingRowIndex is negative when no row is displayed.
            If Me.FirstDisplayedScrollingRowIndex >= 0 Then

                Dim mouseHeight As Integer = PointToClient(MousePosition).Y
                Dim gridHeight As Integer = Me.Height - 5
                Dim headerHeight As Integer = Me.ColumnHeadersHeight + 5
                If mouseHeight < headerHeight Then
                    If FirstDisplayedScrollingRowIndex > 0 Then
                        FirstDisplayedScrollingRowIndex = FirstDisplayedScrollingRowIndex - 1
                    End If
                ElseIf mouseHeight > gridHeight AndAlso FirstDisplayedScrollingRowIndex < Me.RowCount - 1 Then
                    FirstDisplayedScrollingRowIndex = FirstDisplayedScrollingRowIndex + 1
                End If

            End If

        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            ' Delta is 120 per wheel notch, so one notch up from first row 5 gives 4.
            Dim delta = CInt(Me.FirstDisplayedScrollingRowIndex - e.Delta / 120)
            If delta >= 0 And delta < Me.RowCount And Me.FirstDisplayedScrollingRowIndex > 0 Then
                Me.FirstDisplayedScrollingRowIndex = delta
            End If
            MyBase.OnMouseWheel(e)
        End Sub

        ''' <summary>
        ''' A drop on the column header inserts at the top. A negative index appends and selects the
        ''' last row. Otherwise the item goes in front of the hovered row and becomes current.
        ''' </summary>
        Protected Overridable Sub AddDragDroppedItem(item As QueryItem)
            If Me.MouseOverType = DataGridViewHitTestType.ColumnHeader Then
                BindingSource.Insert(0, item)
            ElseIf MouseOverIndex < 0 Then
                ' -1 indicates that the drop occurred outside of a row.
                BindingSource.Add(item)
                Me.BindingSource.MoveLast()
            Else
                BindingSource.Insert(MouseOverIndex, item)
                Me.BindingSource.Position = MouseOverIndex
            End If
        End Sub

        Friend Function CurrentItemIsLastItem() As Boolean

            ' Stays False when nothing is current.
            Dim returnValue As Boolean
            Dim data = Me.BindingSource.Current
            If data IsNot Nothing Then
                returnValue = Me.BindingSource.IndexOf(data).Equals(Me.BindingSource.Count - 1)
            End If
            Return returnValue

        End Function

        Friend Sub DeleteCurrentItem()
            Dim data = Me.BindingSource.Current
            If data IsNot Nothing Then 
                ' Deleting the last row first steps back, so the previous row is current after
                ' removal.
                If CurrentItemIsLastItem() Then
                    Me.BindingSource.MovePrevious()
                End If
                Me.BindingSource.Remove(data)
            End If
        End Sub

        Friend Overridable Function GetDataItems() As IEnumerable(Of QueryItem)

            Dim result As IEnumerable(Of QueryItem)
            ' This cast requires the data source to be exactly a BindingList(Of QueryItem).
            result = CType((BindingSource.DataSource), BindingList(Of QueryItem)).ToList()
            Return result

        End Function

        ''' <summary>
        ''' Up acts only when the item is not first; it removes the item, re-inserts it at index - 1
        ''' and steps the position back. Down acts only when it is not last; it re-inserts after the
        ''' position and moves next.
        ''' </summary>
        Friend Sub MoveCurrentItem(direction As QueryDataGridViewDirection)
            
            Dim data = Me.BindingSource.Current
            If direction = QueryDataGridViewDirection.Up Then
                With Me.BindingSource
                    Dim index As Integer = .IndexOf(data)
                    If index > 0 Then
                        .RemoveCurrent()
                        If .Position = index Then .MovePrevious()
                        .Insert(index - 1, data)
                        .MovePrevious()
                    End If
                End With
            Else
                ' alternate approach
                With Me.BindingSource
                    If .IndexOf(data) < (.Count - 1) Then
                        .RemoveCurrent()
                        .Insert(.Position + 1, data)
                        .MoveNext()
                    End If
                End With
            End If
        End Sub

        Friend Overridable Function GetQueryItemColumnAlias(queryItem As QueryItem) As String

            ' The alias is made unique against the items currently bound to the grid.
            Dim items As New QueryItemCollection(Of QueryItem)(Me.BindingSource.List.Cast(Of QueryItem))
            Return items.GetUniqueColumnAlias(queryItem)

        End Function

        Friend Function GetFunctionSelectItem(queryItem As QueryItem) As SelectItem
            
            Dim item As SelectItem
            ' A blank column name means a formula column, so a function select item is built from
            ' the formula; otherwise the column itself is used, with the alias.
            If String.IsNullOrWhiteSpace(queryItem.Column.Name) Then
                item = SelectItem.GetFunctionSelectItem(GetQueryItemColumnAlias(queryItem), String.Empty, queryItem.Column.Formula)
            Else
                item = New SelectItem(queryItem.Column) With {.ColumnAlias = GetQueryItemColumnAlias(queryItem)}
            End If
            Return item
                
        End Function
        
        Protected Function GetBindingList() As BindingList(Of QueryItem)
            
            Dim bindingList As BindingList(Of QueryItem)
            
            ' With no QueryItems the result is Nothing; otherwise it is a new list, so the grid's
            ' edits do not reach QueryItems.
            If QueryItems IsNot Nothing Then
                bindingList = New BindingList(Of QueryItem)(QueryItems.ToList)
            Else
                bindingList = Nothing
            End If
            Return bindingList

        End Function
        
    End Class
End Namespace
