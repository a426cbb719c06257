Imports System.Reflection
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Edits the options of a list or table being inserted or edited (ArgumentsDialog's Options
    ''' button): column headers, refresh and update modes, the cells kept free around it, and so
    ''' on. Cancel puts every option back as it was.
    ''' </summary>
    Friend Class ArgumentsOptionsDialog
        Inherits Form

        Private ReadOnly _grid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .HelpVisible = False, .PropertySort = PropertySort.NoSort}

        Public Sub New()
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            buttons.Controls.AddRange({cancelButton, okButton})
            Controls.Add(_grid)
            Controls.Add(buttons)
            AcceptButton = okButton
            Me.CancelButton = cancelButton
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(360, 380)
            Text = "Options"
        End Sub

        ''' <summary>
        ''' Shows the options of an object of that type; they change only on OK.
        ''' </summary>
        Friend Overloads Function Show(options As ArgumentsDialogOptions, objectType As XDIFObjectType) As DialogResult
            Dim properties = options.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0).ToList()
            Dim saved = properties.ToDictionary(Function(p) p, Function(p) p.GetValue(options))
            Text = objectType.ToString() & " Options"
            _grid.SelectedObject = options
            Dim result = ShowDialog(ExcelWindow.GetWin32Window())
            If result <> DialogResult.OK Then
                For Each saving In saved
                    saving.Key.SetValue(options, saving.Value)
                Next
            End If
            Return result
        End Function

    End Class
End Namespace
