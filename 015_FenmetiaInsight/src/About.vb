' Fills the About dialog on load from app settings and assembly info, and opens a mail message to
' the support address when the link label is clicked.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public NotInheritable Class About

    Private Sub About_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set the title of the form.
        Text = String.Format(Text, AppSettingshelpers.ProductName)

        ' Initialize all of the text displayed on the About Box.
        LabelProduct.Text = AppSettingshelpers.ProductName
        LabelEdition.Text = AppSettingshelpers.ProductDesc
        ' The suffix is appended in parentheses only when it is non-empty, so a description "Desc"
        ' with suffix "X" shows as "Desc (X)".
        Dim LabelEditionSuffix As String = AssemblyInfo.ProductDescSuffix(My.Application.Info)
        If Not String.IsNullOrEmpty(LabelEditionSuffix) Then
            LabelEdition.Text &= $" ({LabelEditionSuffix})"
        End If
        LabelVersion.Text = ApplicationInformation.ToAboutText()
        LabelCopyright.Text = My.Application.Info.Copyright & " " & My.Application.Info.CompanyName
        LinkLabelWebsite.Text = AppSettingshelpers.SupportEmail
    End Sub

    Private Sub LinkLabelWebsite_Click(sender As Object, e As EventArgs) Handles LinkLabelWebsite.Click
        ' UseShellExecute makes the shell open the mailto URI with the default mail handler
        ' instead of running it as a program.
        Process.Start(New ProcessStartInfo($"mailto:{AppSettingshelpers.SupportEmail}") With {.UseShellExecute = True})
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs)
        Close()
    End Sub
End Class
End Namespace
