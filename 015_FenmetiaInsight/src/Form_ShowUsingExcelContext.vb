Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Shows the add-in's forms in front of Excel, while Excel's context (the window that owns them,
    ''' the message boxes' thread) is in place.
    ''' </summary>
    Friend Module Form_ShowUsingExcelContext

        ''' <summary>
        ''' Shows the form modeless, owned by Excel's window. Mono's Windows Forms takes only a form of
        ''' this process as the owner of a modeless form; there the form shows unowned.
        ''' </summary>
        <Extension()>
        Friend Sub ShowUsingExcelContext(form As Form, owner As IWin32Window)
            If form.Visible Then
                form.Activate()
            ElseIf owner Is Nothing OrElse (IsMono AndAlso Control.FromHandle(owner.Handle) Is Nothing) Then
                form.Show()
            Else
                form.Show(owner)
            End If
        End Sub

        Private ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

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
