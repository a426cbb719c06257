' Shows a modal Yes/No or OK/Cancel dialog with an optional check box, reusing one shared form
' instance until a dialog result closes it. The Show overloads fill in the owner window,
' defaulting to ExcelWindow.GetWin32Window. They also set the caption and the check box state,
' then show the form modally while a shared wait handle is reset. Button layout and icon are
' applied when the form loads.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    Public Class MessageBoxCheckBox
        ''' <summary>
        ''' Only the first button's click writes this field, and Show never resets it. Closing with
        ''' the other button leaves the value from an earlier dialog.
        ''' </summary>
        Public Shared CheckBoxChecked As Boolean = False

        ''' <summary>
        ''' SetIconAndButtons reads this when the form loads, so Show must set it before ShowDialog.
        ''' </summary>
        Friend MessageBoxType As MessageBoxCheckBoxType

        Private Shared _instance As MessageBoxCheckBox
        Private Shared ReadOnly Property Instance As MessageBoxCheckBox
            Get
                If _instance Is Nothing Then
                    _instance = New MessageBoxCheckBox
                End If
                Return _instance
            End Get
        End Property

        Public Shared ReadOnly Property IsShowing As Boolean
            Get
                ' Reads the field rather than the Instance property, so asking never creates a
                ' form.
                Return _instance IsNot Nothing AndAlso _instance.Visible
            End Get
        End Property

        Public Shared Shadows Function Show(text As String, messageBoxType As MessageBoxCheckBoxType) As DialogResult
            Return Show(text, messageBoxType, ExcelWindow.GetWin32Window)
        End Function
        Public Shared Shadows Function Show(text As String, messageBoxType As MessageBoxCheckBoxType, owner As IWin32Window) As DialogResult
            Return Show(text, String.Empty, messageBoxType, owner, False)
        End Function

        Public Shared Shadows Function Show(text As String, checkBoxText As String, messageBoxType As MessageBoxCheckBoxType, owner As IWin32Window, enableCheckBox As Boolean) As DialogResult
            ' The check box starts checked exactly when it is enabled.
            Return Show(text, checkBoxText, messageBoxType, owner, enableCheckBox, enableCheckBox)
        End Function

        Public Shared Shadows Function Show(text As String, checkBoxText As String, messageBoxType As MessageBoxCheckBoxType, owner As IWin32Window, enableCheckBox As Boolean, checkCheckBox As Boolean) As DialogResult
            Dim dialog As MessageBoxCheckBox = MessageBoxCheckBox.Instance
            dialog.Text = AppSettingshelpers.ProductName
            dialog.MessageBoxType = messageBoxType
            dialog.CheckBox1.Text = checkBoxText
            ' With no check box text the box is hidden, and the enable and check flags are
            ' ignored.
            If String.IsNullOrWhiteSpace(checkBoxText) Then
                dialog.CheckBox1.Hide()
            Else
                dialog.CheckBox1.Checked = checkCheckBox
                dialog.CheckBox1.Enabled = enableCheckBox
            End If
            dialog.MessageLabel.Text = text

            Dim result As DialogResult
            Try
                ' Code waiting on this handle blocks while the dialog is open. The Finally block
                ' sets the handle even if ShowDialog throws, so waiters are not left blocked.
                Globals.MsgBoxEventWaitHandle.Reset() 'pause until dialog closed
                If owner Is Nothing Then
                    result = dialog.ShowDialog
                Else
                    result = dialog.ShowDialog(owner)
                End If
            Finally
                Globals.MsgBoxEventWaitHandle.Set() 'release code

            End Try

            If result <> DialogResult.None Then dialog.Dispose()
            dialog = Nothing

            ' A result of None keeps the form for reuse. Any other result disposes it and clears
            ' the shared reference, so the next Show builds a fresh form.
            If result <> DialogResult.None Then _instance = Nothing 'ensures that the instance will not be re-used

            Return result
        End Function

        Private Sub YesButton_Click(sender As System.Object, e As System.EventArgs) Handles YesButton.Click
            CheckBoxChecked = CheckBox1.Checked
            Me.DialogResult = YesButton.DialogResult
            Me.Close()
        End Sub

        Private Sub NoButton_Click(sender As System.Object, e As System.EventArgs) Handles NoButton.Click
            Me.DialogResult = NoButton.DialogResult
            Me.Close()
        End Sub

        Private Sub MessageBoxCheckBox_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
            ' Clearing here also covers forms disposed outside Show, so Instance never hands back
            ' a disposed form.
            MessageBoxCheckBox._instance = Nothing
        End Sub

        Private Sub MessageBoxCheckBox_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
            SetIconAndButtons()
            Me.BringToFront()
        End Sub

        Private Sub SetIconAndButtons()
            If MessageBoxType = MessageBoxCheckBoxType.YesNo Then
                Me.YesButton.Text = "Yes"
                Me.YesButton.DialogResult = DialogResult.Yes
                Me.NoButton.Text = "No"
                Me.NoButton.DialogResult = DialogResult.No
                Me.PictureBox1.Image = SystemIcons.Question.ToBitmap
            Else
                Me.YesButton.Text = "OK"
                Me.YesButton.DialogResult = DialogResult.OK
                Me.NoButton.Text = "Cancel"
                Me.NoButton.DialogResult = DialogResult.Cancel
                Me.PictureBox1.Image = SystemIcons.Information.ToBitmap
                ' Enter and Escape map to the buttons only in the OK/Cancel layout.
                Me.AcceptButton = YesButton
                Me.CancelButton = NoButton
            End If
        End Sub

        ''' <summary>
        ''' Widens the form by the measured text width minus the label's left offset minus 20. For
        ''' example, width 400, text 300 wide and label at x 60 give 400 + 300 − 60 − 20 = 620. Show
        ''' sets the check box text before the message, so the 40-pixel shrink sees the current
        ''' call's check box text.
        ''' </summary>
        Private Sub MessageLabel_TextChanged(sender As Object, e As System.EventArgs) Handles MessageLabel.TextChanged
            Dim g As System.Drawing.Graphics
            g = System.Drawing.Graphics.FromHwnd(Me.Handle)
            Dim sizef As SizeF = g.MeasureString(MessageLabel.Text, MessageLabel.Font)
            Me.Width = CInt(Me.Width + (sizef.Width - MessageLabel.Location.X - 20))
            g.Dispose()
            If String.IsNullOrWhiteSpace(Me.CheckBox1.Text) Then
                Me.Height = Me.Height - 40
            End If
        End Sub
    End Class
End Namespace
