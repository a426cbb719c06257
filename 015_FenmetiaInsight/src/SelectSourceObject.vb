Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Lets the user pick the configured list, table or visualisation to insert (ObjectType tells which), by
    ''' category. SelectedObject is the choice after OK.
    ''' </summary>
    Friend Class SelectSourceObject
        Inherits Form

        ''' <summary>
        ''' With HideSelection off, the chosen node stays highlighted while focus is on the buttons.
        ''' </summary>
        Private ReadOnly _tree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
        ''' <summary>
        ''' OK starts disabled. AfterSelect enables it only for a node carrying an object, so a
        ''' category node can't be confirmed.
        ''' </summary>
        Private ReadOnly _okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False}

        Public Sub New()
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            buttons.Controls.AddRange({cancelButton, _okButton})
            Controls.Add(_tree)
            Controls.Add(buttons)
            AcceptButton = _okButton
            Me.CancelButton = cancelButton
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            ShowInTaskbar = False
            ' CenterParent centres the dialog on the form that owns it.
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(320, 380)
            ' Category nodes have no Tag, so selecting one disables OK again.
            AddHandler _tree.AfterSelect, Sub(s, e) _okButton.Enabled = TypeOf e.Node.Tag Is XDIFObjectBase
            AddHandler _tree.NodeMouseDoubleClick, Sub(s, e)
                                                        ' Double-clicking a category node does not close the
                                                        ' form; only an object node confirms.
                                                        If TypeOf e.Node.Tag Is XDIFObjectBase Then
                                                            DialogResult = DialogResult.OK
                                                        End If
                                                    End Sub
        End Sub

        ''' <summary>
        ''' Set this before showing the form, because OnLoad reads it. Table and Visualisation pick
        ''' their managers, and any other value, the default included, lists the lists.
        ''' </summary>
        Friend Property ObjectType As XDIFObjectType

        Friend ReadOnly Property SelectedObject As XDIFObjectBase
            Get
                ' Returns Nothing when no node is selected or the selected node is a category.
                Return If(_tree.SelectedNode Is Nothing, Nothing, TryCast(_tree.SelectedNode.Tag, XDIFObjectBase))
            End Get
        End Property

        Protected Overrides Sub OnLoad(e As EventArgs)
            Dim objects As IEnumerable(Of XDIFObjectBase)
            If ObjectType = XDIFObjectType.Table Then
                Text = "Insert Table"
                objects = TableManager.Tables.Cast(Of XDIFObjectBase)()
            ElseIf ObjectType = XDIFObjectType.Visualisation Then
                Text = "Insert Visualisation"
                objects = VisualisationManager.Visualisations.Cast(Of XDIFObjectBase)()
            Else
                Text = "Insert List"
                objects = ListManager.Lists.Cast(Of XDIFObjectBase)()
            End If

            _tree.BeginUpdate()
            ' Hidden objects are dropped. A Nothing category becomes the empty string, so it joins
            ' the uncategorised group, and groups sort by name, so "" comes first.
            For Each group In objects.Where(Function(o) o.IsVisible()).GroupBy(Function(o) If(o.CategoryName, String.Empty)).OrderBy(Function(g) g.Key)
                Dim parent As TreeNodeCollection = _tree.Nodes
                ' Uncategorised objects sit at the root, and the others go under a node named by
                ' their category. For example, objects in "Sales" and objects with no category
                ' give root items plus a Sales folder.
                If group.Key.Length > 0 Then parent = _tree.Nodes.Add(group.Key).Nodes
                For Each item In group.OrderBy(Function(o) o.DisplayName)
                    parent.Add(New TreeNode(item.DisplayName) With {.Tag = item, .ToolTipText = item.Description})
                Next
            Next
            ' Nodes are expanded before EndUpdate so the whole tree is drawn once, already open.
            _tree.ExpandAll()
            _tree.EndUpdate()
            MyBase.OnLoad(e)
        End Sub

    End Class
End Namespace
