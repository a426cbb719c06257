Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Shows the add-in's forms in front of Excel, while Excel's context (the window that owns them,
    ''' the message boxes' thread) is in place.
    ''' </summary>
    Friend Module Form_ShowUsingExcelContext

        <Extension()>
        Friend Sub ShowUsingExcelContext(form As Form, owner As IWin32Window)
            If form.Visible Then
                form.Activate()
            Else
                form.Show(owner)
            End If
        End Sub

        <Extension()>
        Friend Function ShowDialogUsingExcelContext(form As Form) As DialogResult
            Dim previousThread = XDIFMsgBox.ShowOnThread
            ' Message boxes raised while the dialog is open belong to the dialog's thread.
            XDIFMsgBox.ShowOnThread = Threading.Thread.CurrentThread
            Try
                Return form.ShowDialog(ExcelWindow.GetWin32Window())
            Finally
                XDIFMsgBox.ShowOnThread = previousThread
            End Try
        End Function

    End Module
End Namespace
