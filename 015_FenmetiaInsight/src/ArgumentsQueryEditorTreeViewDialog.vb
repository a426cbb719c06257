Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Edits the query of a list or table (ArgumentsDialog's Query Editor): the order its rows are
    ''' sorted in and the filters on its columns, in the sort and filter grids (rows are dragged in
    ''' from and out of the grids, moved with the buttons, and removed with Delete). OK writes them
    ''' back to SettingsAndValues; Cancel leaves it as it was.
    ''' </summary>
    Friend Class ArgumentsQueryEditorTreeViewDialog
        Inherits Form

        Private ReadOnly _sortGrid As New SortDataGridView With {.Dock = DockStyle.Fill}
        Private ReadOnly _filterGrid As New FilterDataGridView With {.Dock = DockStyle.Fill}

        Public Sub New()
            Dim split As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
            split.Panel1.Controls.Add(_sortGrid)
            split.Panel1.Controls.Add(New Label With {.Text = "Sort by", .Dock = DockStyle.Top})
            split.Panel2.Controls.Add(_filterGrid)
            split.Panel2.Controls.Add(New Label With {.Text = "Filters", .Dock = DockStyle.Top})

            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim upButton As New Button With {.Text = "Up"}
            Dim downButton As New Button With {.Text = "Down"}
            Dim deleteButton As New Button With {.Text = "Delete"}
            buttons.Controls.AddRange({cancelButton, okButton, deleteButton, downButton, upButton})
            AddHandler upButton.Click, Sub(s, e) ActiveGrid()?.MoveCurrentItem(QueryDataGridViewDirection.Up)
            AddHandler downButton.Click, Sub(s, e) ActiveGrid()?.MoveCurrentItem(QueryDataGridViewDirection.Down)
            AddHandler deleteButton.Click, Sub(s, e) ActiveGrid()?.DeleteCurrentItem()

            Controls.Add(split)
            Controls.Add(buttons)
            AcceptButton = okButton
            Me.CancelButton = cancelButton
            FormBorderStyle = FormBorderStyle.Sizable
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(480, 420)
            Text = "Query Editor"
        End Sub

        Friend Property Connection As Connection
        Friend Property SettingsAndValues As ArgumentsDialogValues
        Friend Property XDIFObject As XDIFObjectBase
        Friend Property ObjectType As XDIFObjectType
        Friend Property AdditionalListSettings As Dictionary(Of List, ArgumentsDialogValues)

        Private Function ActiveGrid() As QueryDataGridView
            If _filterGrid.ContainsFocus Then Return _filterGrid
            Return _sortGrid
        End Function

        Protected Overrides Sub OnLoad(e As EventArgs)
            If XDIFObject IsNot Nothing Then Text = "Query Editor - " & XDIFObject.DisplayName
            _sortGrid.DataItems = SettingsAndValues.SortItems
            _filterGrid.Parameters = If(XDIFObject?.Parameters, Enumerable.Empty(Of IParameter)())
            _filterGrid.DataItems = If(SettingsAndValues.FilterItems, New FilterItemCollection())
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                Dim sortItems = _sortGrid.GetDataItems().ToList()
                SettingsAndValues.SortItems.Clear()
                For Each item In sortItems
                    SettingsAndValues.SortItems.Add(item)
                Next
                SettingsAndValues.FilterItems = New FilterItemCollection(_filterGrid.GetDataItems())
            End If
            MyBase.OnFormClosing(e)
        End Sub

    End Class
End Namespace
