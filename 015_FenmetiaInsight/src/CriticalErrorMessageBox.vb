Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Shows an exception no handler caught, with its inner messages, and writes it to the trace.
    ''' </summary>
    Friend NotInheritable Class CriticalErrorMessageBox

        Private Sub New()
        End Sub

        Friend Shared Sub ShowEx(ex As Exception)
            If ex Is Nothing Then Return
            Dim message As New Text.StringBuilder(ex.Message)
            Dim inner = ex.InnerException
            While inner IsNot Nothing
                message.AppendLine().Append(inner.Message)
                inner = inner.InnerException
            End While
            Trace.WriteLine(ex.ToString(), "Error")
            MessageBox.Show(ExcelWindow.GetWin32Window(), message.ToString(), AppSettingshelpers.ProductName & " - Critical Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

    End Class

    ''' <summary>
    ''' Error message box of the dialogs (Note).
    ''' </summary>
    Friend NotInheritable Class WinUtils

        Private Sub New()
        End Sub

        Friend Shared Sub ErrMsgBoxEx(ex As Exception)
            XDIFMsgBox.ShowEx(ex)
        End Sub

    End Class
End Namespace
