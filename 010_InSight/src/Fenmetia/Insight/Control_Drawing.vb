' Extension helpers that stop and restart painting of a Windows Forms control with the Win32
' WM_SETREDRAW message, and that test whether a control is still usable. SuspendDrawing and
' ResumeDrawing are meant to be called as a pair around a batch of updates.
Imports System.Runtime.InteropServices

Namespace Fenmetia.Insight
Public Module Control_Drawing

	Private Const WM_SETREDRAW As Int32 = 11

	Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32

	<Runtime.CompilerServices.Extension()> _
	Public Sub ResumeDrawing(Target As Windows.Forms.Control,
							 Redraw As Boolean)
		If Not Target.IsDisposed Then
			SendMessage(Target.Handle, WM_SETREDRAW, 1, 0)
			' While redraw was off, changes were not painted, so Refresh forces a repaint now;
			' pass False to leave repainting for later.
			If Redraw Then Target.Refresh()
		End If
	End Sub

	<Runtime.CompilerServices.Extension()> _
	Public Sub SuspendDrawing(Target As Windows.Forms.Control)
		If Not Target.IsDisposed Then
			SendMessage(Target.Handle, WM_SETREDRAW, 0, 0)
		End If
	End Sub

	<Runtime.CompilerServices.Extension()> _
	Public Sub ResumeDrawing(Target As Windows.Forms.Control)
		ResumeDrawing(Target, True)
	End Sub

	<Runtime.CompilerServices.Extension()> _
	Public Function Valid(Target As Windows.Forms.Control) As Boolean
		If Target Is Nothing Then
			Return False
		ElseIf Target.IsDisposed Then
			Return False
		ElseIf Target.Disposing Then
			Return False
		ElseIf Not Target.IsHandleCreated Then
			Return False
		Else
			Return True
		End If
	End Function

End Module
End Namespace
