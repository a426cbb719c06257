Imports System.ComponentModel
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Columns grid of the query editor: the columns a list selects, in their order. A column
    ''' dropped from the tree becomes a SelectItem with a unique alias; a row dragged within the
    ''' grid moves.
    ''' </summary>
    Friend Class SelectDataGridView
        Inherits QueryDataGridView

        Friend Property DataItems As IEnumerable(Of SelectItem)
            Get
                Return QueryItems.Cast(Of SelectItem)()
            End Get
            Set(value As IEnumerable(Of SelectItem))
                QueryItems = value
                BindingSource.DataSource = New BindingList(Of SelectItem)(GetBindingList().Cast(Of SelectItem).ToList())
                DataSource = BindingSource
            End Set
        End Property

        ''' <summary>
        ''' The selected columns as the grid holds them; the sort grid may order by these only.
        ''' </summary>
        Friend ReadOnly Property Items As BindingSource
            Get
                Return BindingSource
            End Get
        End Property

        Friend Shadows Function GetDataItems() As IEnumerable(Of SelectItem)
            Return CType(BindingSource.DataSource, BindingList(Of SelectItem)).ToList()
        End Function

        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            Dim data = e.Data.GetData(e.Data.GetFormats()(0))
            If BindingSource.Contains(data) Then
                ' A row moved within the grid: removed here, so the drag source leaves it.
                If MouseOverIndex > BindingSource.IndexOf(data) Then MouseOverIndex -= 1
                BindingSource.Remove(data)
                _removeItem = False
                AddDragDroppedItem(CType(data, QueryItem))
            ElseIf TypeOf data Is QueryItem Then
                AddDragDroppedItem(GetFunctionSelectItem(CType(data, QueryItem)))
            End If
            MouseOverIndex = DEFAULT_INDEX
            MyBase.OnDragDrop(e)
        End Sub

    End Class
End Namespace
