Namespace Fenmetia.Insight
    ''' <summary>
    ''' Asks for one line of text. Cancel gives back the default, so a caller sees no change.
    ''' </summary>
    Friend Class InputBox
        Inherits Form

        ''' <summary>
        ''' Kept as a field so Show can read the text after the dialog closes.
        ''' </summary>
        Private ReadOnly _textBox As New TextBox With {.Dock = DockStyle.Top}

        Private Sub New(title As String, prompt As String, [default] As String)
            Dim label As New Label With {.Text = prompt, .Dock = DockStyle.Top, .AutoSize = False, .Height = 40}
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            ' With right-to-left flow the first control added sits rightmost: Cancel on the right,
            ' OK to its left.
            buttons.Controls.AddRange({cancelButton, okButton})
            _textBox.Text = [default]
            ' Docking starts from the last control added: the buttons take the bottom, the label
            ' the top, and the text box docks under the label.
            Controls.Add(_textBox)
            Controls.Add(label)
            Controls.Add(buttons)
            Padding = New Padding(8)
            ' Enter presses OK and Esc presses Cancel.
            AcceptButton = okButton
            Me.CancelButton = cancelButton
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(360, 110)
            Text = title
        End Sub

        ''' <summary>
        ''' Hides Form.Show. Returns the typed text only on OK; Cancel, Esc or closing the window
        ''' returns the default unchanged.
        ''' </summary>
        Friend Shared Shadows Function Show(title As String, prompt As String, [default] As String) As String
            Using box As New InputBox(title, prompt, [default])
                ' The text is read before Using disposes the form.
                If box.ShowDialog(ExcelWindow.GetWin32Window()) = DialogResult.OK Then Return box._textBox.Text
            End Using
            Return [default]
        End Function

    End Class
End Namespace
