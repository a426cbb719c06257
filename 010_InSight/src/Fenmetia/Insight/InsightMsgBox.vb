Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
''' <summary>
''' Shared modal message box. Only one instance is kept at a time, and the hidden-message list lasts
''' as long as the shared state does.
''' </summary>
Public Class InsightMsgBox
    Private Shared _instance As InsightMsgBox
    Private Shared syncLockObject = New Object()
    ''' <summary>
    ''' Messages are matched on their exact text, so the same wording with different details is
    ''' hidden too.
    ''' </summary>
    Private Shared _hiddenMessages As New List(Of String) ' messages that the user has selected to not show

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Shared ReadOnly Property Instance() As InsightMsgBox
        Get
            If _instance Is Nothing Then
                _instance = New InsightMsgBox()
            End If
            Return _instance
        End Get
    End Property

    '''<summary>
    ''' Returns whether or not the messagebox is currently being shown.
    '''</summary>
    Public Shared ReadOnly Property IsShowing() As Boolean
        Get
            ' Stays False until a dialog has been shown, and again once Show has cleared the
            ' instance.
            Return _instance IsNot Nothing _
                AndAlso _instance.IsHandleCreated _
                AndAlso _instance.Visible
        End Get
    End Property

    '''<summary>
    ''' Shows a Insight Message Box with the given message and default detail text
    '''</summary>
    Public Shared Sub Show(messageText As String)
        Show(messageText, String.Empty)
    End Sub

    '''<summary>
    ''' Shows a Insight Message Box with the given message and detail text
    '''</summary>
    Public Shared Sub Show(messageText As String, detailText As String)

        ' don't show the message if the user previously asked us not to show it again
        If _hiddenMessages.Contains(messageText) Then
            Return
        End If
        Dim dr As DialogResult
        With Instance
            .Text = AppSettingshelpers.ProductName
            .MessageLabel.Text = messageText
            ' need to split the messages into lines and trim off the whitespace in order to get
            ' this to align correctly
            Dim detailAry As New List(Of String)
            ' Splitting on the line feed leaves a CR on each piece of CR LF text, and Trim removes
            ' it.
            For Each item In detailText.Split(ControlChars.Lf)
                detailAry.Add(item.Trim)
            Next
            .DetailTextbox.Lines = detailAry.ToArray
            ' don't show the detail button if no details have been specified
            .DetailsButton.Visible = .DetailTextbox.Lines.Length > 0
            Try
                ' The handle is reset while the dialog is up. It is set again in Finally, so
                ' waiters are released even if ShowDialog throws.
                Globals.MsgBoxEventWaitHandle.Reset()
                ' A zero handle means no Excel window has been recorded, so the dialog opens
                ' without an owner.
                If ExcelWindow.Handle.ToInt32 Then
                    Dim ExcelNativeWin As System.Windows.Forms.NativeWindow = ExcelWindow.GetNativeWindow
                    If ExcelNativeWin IsNot Nothing Then
                        dr = .ShowDialog(ExcelNativeWin)
                    Else
                        dr = .ShowDialog()
                    End If
                Else
                    dr = .ShowDialog()
                End If
            Finally
                Globals.MsgBoxEventWaitHandle.Set()
            End Try
        End With
        If dr = DialogResult.None Then
            ' keep the instance open so that we don't have to re-align the controls
        Else
            ' Any closing result drops the instance. The OK handler disposes the form, and any other
            ' close disposes it here, so the next Show must build a fresh one through Instance.
            If _instance IsNot Nothing AndAlso Not _instance.IsDisposed Then
                _instance.Dispose()
            End If
            _instance = Nothing
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' It's not likely that a thread switch can occur here, but multiple instances of Excel or help windows
        ' could be open at once.
        SyncLock syncLockObject
            If DontShowAgainCheckbox.Checked Then
                _hiddenMessages.Add(MessageLabel.Text)
            End If
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
            MyBase.Dispose()
        End SyncLock
    End Sub

    Private Sub InsightMsgBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Caps the form at 90% of the working area. For example, 1920x1040 gives 1728x936.
        Me.MaximumSize = New Size(SystemInformation.WorkingArea.Width * 0.9, SystemInformation.WorkingArea.Height * 0.9)
        Form_Center.Center(Me, Me.DefaultSize)
        Me.BringToFront()
    End Sub

    Private Sub DetailsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DetailsButton.Click
        If DetailTextbox.Visible Then
            DetailTextbox.Visible = False
            DetailsButton.Image = My.Resources.DownArrow
        Else
            DetailTextbox.Visible = True
            DetailsButton.Image = My.Resources.UpArrow
        End If
    End Sub
End Class
End Namespace
