Imports System.Windows.Forms

''' <summary>
''' The add-in's error dialog: the message, with the details hidden until asked for (its layout
''' and texts come from the form's resources).
''' </summary>
<Collection("Insight")>
Public Class MessageBoxTests

    <Fact>
    Public Sub ShowEx_ShowsTheMessage_WithTheDetailsFolded()
        Dim unused = TestSetup.Application
        ' ShowExAsync returns without waiting for the dialog, so the test polls for it below.
        XDIFMsgBox.ShowExAsync(New InsightException("The list could not be refreshed.", New InvalidOperationException("Connection 1 refused the query.")))

        Dim box As Form = Nothing
        ' OpenForms is polled up to 100 times, 100 ms apart (about ten seconds), until an
        ' XDIFMsgBox is visible.
        For attempt = 1 To 100
            box = System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(form) TypeOf form Is XDIFMsgBox)
            If box IsNot Nothing AndAlso box.Visible Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' A box that never showed leaves box Nothing, or a hidden form, after the loop.
        Assert.NotNull(box)

        Dim message As String = Nothing, detailsShown As Boolean, buttons As String() = Nothing
        ' The controls are read and the form is closed on the form's own UI thread through Invoke,
        ' because WinForms controls must be used on the thread that made them.
        box.Invoke(Sub()
                       message = box.Controls.Find("MessageLabel", True).Single().Text
                       detailsShown = box.Controls.Find("DetailTextbox", True).Single().Visible
                       buttons = {box.Controls.Find("DetailsButton", True).Single().Text, box.Controls.Find("OK_Button", True).Single().Text}
                       box.Close()
                   End Sub)

        Assert.Contains("The list could not be refreshed.", message)
        ' The details text box stays hidden until Details is pressed.
        Assert.False(detailsShown)
        Assert.Equal({"Details", "OK"}, buttons)
    End Sub

End Class
