' Dialog for editing the note of the range selected when it opens. The note is read into the text
' box on load and written back on OK.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Friend Class Note

    Dim styleRange As IRange

    Protected Overrides Sub OnLoad(e As EventArgs)
        styleRange = ExcelProviders.Application.Selection

        txtNote.Text = styleRange.Note

        MyBase.OnLoad(e)
    End Sub


    Private Sub btnOK_Click(sender As Object, e As System.EventArgs) Handles btnOK.Click
        ' If writing the note fails, the error is shown and DialogResult stays unset, so the
        ' dialog remains open.
        Try
            styleRange.Note = txtNote.Text
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            WinUtils.ErrMsgBoxEx(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
End Namespace
