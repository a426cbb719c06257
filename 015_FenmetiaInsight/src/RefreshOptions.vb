' Centres a dialog over the Excel window, shows the workbook's activate-on-open and
' refresh-on-open settings, and saves them only when OK is pressed. Clearing the cache asks for
' confirmation first, then puts the loaded configuration files back into the cache and resets
' error flags and performance counters.
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Diagnostics
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Friend Class RefreshOptions

    Private Sub RefreshOptions_Load(sender As Object, e As EventArgs) _
    Handles MyBase.Load

        ' Subtracting half the form's size from the Excel window's centre centres the form, e.g.
        ' centre X 800 and width 400 give Left 600.
        Me.Left = ExcelWindow.CentreX - CInt(Me.Width / 2)
        Me.Top = ExcelWindow.CentreY - CInt(Me.Height / 2)


        ' The checkbox's own text is the format template, so the product name fills its {0}
        ' placeholder.
        ActivateCheckBox.Text = String.Format(ActivateCheckBox.Text, AppSettingshelpers.ProductName)
        ActivateCheckBox.Checked = NameManager.GetActivateOnOpen

        RefreshCheckBox.Checked = NameManager.GetRefreshOnOpen

    End Sub

    Private Sub ClearCacheButton_Click(sender As Object, e As EventArgs)
        Dim response = MessageBox.Show("This will clear the previously fetched data.", AppSettingshelpers.ProductName, MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
        If response = System.Windows.Forms.DialogResult.OK Then
            MemoryCache.Instance.Clear()

            Dim keys = ConfigurationManager.Instance.LoadedFilePathStrings

            ' Adding the configuration files again keeps them listed after the clear, with one
            ' Json type per path so both lists match in length.
            MemoryCache.Instance.AddItem("Configuration Files",
                                         keys,
                                         (From item In keys Select DataType.Json).ToList,
                                         ConfigurationManager.Instance.GetLoadedFilesMetadata,
                                         False)
            FunctionManager.ClearErrorFlags()
            ConnectionManager.ClearErrorFlags()
            FunctionPerformance.Reset()

        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        ' Close skips this call, so checkbox changes are kept only through OK.
        NameManager.SaveWorkbookSettings(ActivateCheckBox.Checked, RefreshCheckBox.Checked)
        Me.Close()
    End Sub

End Class

End Namespace
