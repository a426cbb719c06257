' A dialog for editing a TestEmail's sender, recipient, subject and body before it is sent. On
' Load the text boxes are filled from EmailSettings. Send validates To and then From, and copies
' the text back into that same TestEmail object only if both pass, then closes with
' DialogResult.OK. The caller therefore reads the edits from the object it passed in. A failed
' check shows one message and leaves both the dialog and the settings unchanged.
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class AutomationTestEmail

    Private Const EMAILREGEX As String = "^[\w-']+(\.[\w-']+)*@([a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)*?\.[a-zA-Z]{2,6}|(\d{1,3}\.){3}\d{1,3})(:\d{4})?(\s?;\s?[\w-]+(\.[\w-]+)*@([a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)*?\.[a-zA-Z]{2,6}|(\d{1,3}\.){3}\d{1,3})(:\d{4})?)*$"
    ''' <summary>
    ''' Matches any text containing a single digit inside braces, such as "{1}".
    ''' </summary>
    Private Const TOKENREGEX As String = ".*\{\d\}.*"

    Public Sub New(ByVal email As TestEmail)
        InitializeComponent()
        EmailSettings = email
    End Sub

    Public Property EmailSettings As TestEmail

    Private Sub AutomationTestEmail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        EmailFromTextBox.Text = EmailSettings.From
        EmailToTextBox.Text = EmailSettings.To
        EmailSubjectTextBox.Text = EmailSettings.Subject
        EmailBodyTextBox.Text = EmailSettings.Body
    End Sub

    Private Sub ButtonSend_Click(sender As Object, e As EventArgs) Handles ButtonSend.Click
        If ValidateTestEmail() Then
            FillEmailSettingsFromUI()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub FillEmailSettingsFromUI()
        EmailSettings.From = EmailFromTextBox.Text
        EmailSettings.To = EmailToTextBox.Text
        EmailSettings.Subject = EmailSubjectTextBox.Text
        EmailSettings.Body = EmailBodyTextBox.Text
    End Sub

    Private Function ValidateTestEmail() As Boolean
        ' Every error message starts with this shared heading, followed by a blank line.
        Dim ErrorMessage = Fenmetia.Insight.Configuration.ResourceHelper.GetString("Messages\Automation", "Unable_To_Send_Email") +
                       Environment.NewLine + Environment.NewLine

        Dim isValid = True
        'To email either empty or invalid or does not contain a token(e.g. {1})
        If (String.IsNullOrWhiteSpace(EmailToTextBox.Text)) Then
            XDIFMsgBox.ShowMsg(ErrorMessage +
                       Fenmetia.Insight.Configuration.ResourceHelper.GetString("Messages\Automation", "No_To_Email"))
            Return False
        ElseIf Not Regex.IsMatch(EmailToTextBox.Text, EMAILREGEX) AndAlso Not Regex.IsMatch(EmailToTextBox.Text, TOKENREGEX) Then
            XDIFMsgBox.ShowMsg(ErrorMessage +
                        Fenmetia.Insight.Configuration.ResourceHelper.GetString("Messages\Automation", "Invalid_To_Email"))
            Return False
        ElseIf String.IsNullOrWhiteSpace(EmailFromTextBox.Text) Then
            XDIFMsgBox.ShowMsg(ErrorMessage +
                       Fenmetia.Insight.Configuration.ResourceHelper.GetString("Messages\Automation", "No_From_Email"))
            Return False
        ElseIf Not Regex.IsMatch(EmailFromTextBox.Text, EMAILREGEX) AndAlso Not Regex.IsMatch(EmailFromTextBox.Text, TOKENREGEX) Then
            XDIFMsgBox.ShowMsg(ErrorMessage +
                        Fenmetia.Insight.Configuration.ResourceHelper.GetString("Messages\Automation", "Invalid_From_Email"))
            Return False
        Else
            Return isValid
        End If
    End Function

End Class
End Namespace
