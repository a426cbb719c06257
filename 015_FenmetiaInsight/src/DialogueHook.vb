Imports System.Runtime.InteropServices

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Watches the windows Excel's thread opens (a CBT hook) and the messages they get (a
    ''' CALLWNDPROC hook). When Excel's Function Arguments dialog opens on one of the add-in's
    ''' functions, a lookup button is drawn on it (WinAPILookupButton), repainted with the dialog and
    ''' removed with it. The hooks exist only where Windows' user32 does; elsewhere there is no
    ''' Function Arguments dialog and nothing is hooked.
    ''' </summary>
    Friend NotInheritable Class DialogueHook

        Private Const WH_CALLWNDPROC As Integer = 4
        Private Const WH_CBT As Integer = 5
        Private Const HCBT_ACTIVATE As Integer = 5
        Private Const HCBT_DESTROYWND As Integer = 4
        Private Const WM_PAINT As Integer = &HF
        Private Const WM_WINDOWPOSCHANGED As Integer = &H47
        Private Const WM_NCACTIVATE As Integer = &H86

        <StructLayout(LayoutKind.Sequential)>
        Private Structure CWPSTRUCT
            Public lParam As IntPtr
            Public wParam As IntPtr
            Public message As Integer
            Public hwnd As IntPtr
        End Structure

        Private Shared _cbtHook As IntPtr
        Private Shared _callWndProcHook As IntPtr
        ' Kept in fields so the delegates live as long as the native hooks point at them.
        Private Shared ReadOnly _cbtProc As New WinAPI.HookProcDelegate(AddressOf CBTProc)
        Private Shared ReadOnly _callWndProc As New WinAPI.HookProcDelegate(AddressOf CallWndProc)
        Private Shared _functionWizardHwnd As IntPtr
        Private Shared _lookupButton As WinAPILookupButton

        Private Sub New()
        End Sub

        Private Shared ReadOnly Property CanHook As Boolean
            Get
                Return Environment.OSVersion.Platform = PlatformID.Win32NT
            End Get
        End Property

        Friend Shared Sub CreateCBTHook()
            If Not CanHook OrElse _cbtHook <> IntPtr.Zero Then Return
            _cbtHook = WinAPI.SetWindowsHookEx(CType(WH_CBT, WinAPI.HookType), _cbtProc, IntPtr.Zero, WinAPI.GetCurrentThreadId())
        End Sub

        Friend Shared Sub CreateCALLWNDPROCHook()
            If Not CanHook OrElse _callWndProcHook <> IntPtr.Zero Then Return
            _callWndProcHook = WinAPI.SetWindowsHookEx(CType(WH_CALLWNDPROC, WinAPI.HookType), _callWndProc, IntPtr.Zero, WinAPI.GetCurrentThreadId())
        End Sub

        Friend Shared Sub RemoveCBTHook()
            If _cbtHook = IntPtr.Zero Then Return
            WinAPI.UnhookWindowsHookEx(_cbtHook)
            _cbtHook = IntPtr.Zero
            RemoveLookupButton()
        End Sub

        Friend Shared Sub RemoveCALLWNDPROCHook()
            If _callWndProcHook = IntPtr.Zero Then Return
            WinAPI.UnhookWindowsHookEx(_callWndProcHook)
            _callWndProcHook = IntPtr.Zero
        End Sub

        ''' <summary>
        ''' A window being activated that is the Function Arguments dialog gets the lookup button; the
        ''' button goes when that window is destroyed.
        ''' </summary>
        Private Shared Function CBTProc(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
            Try
                If code = HCBT_ACTIVATE AndAlso _functionWizardHwnd = IntPtr.Zero AndAlso FunctionWizardManager.IsFunctionArgumentsBasic(wParam) Then
                    _functionWizardHwnd = wParam
                    _lookupButton = New WinAPILookupButton(wParam)
                ElseIf code = HCBT_DESTROYWND AndAlso wParam = _functionWizardHwnd Then
                    RemoveLookupButton()
                End If
            Catch ex As Exception
                Trace.WriteLine("Function wizard hook: " & ex.Message, "Error")
            End Try
            Return WinAPI.CallNextHookEx(_cbtHook, code, wParam, lParam)
        End Function

        ''' <summary>
        ''' Repaints the lookup button whenever the Function Arguments dialog paints or moves.
        ''' </summary>
        Private Shared Function CallWndProc(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
            Try
                If code >= 0 AndAlso _lookupButton IsNot Nothing Then
                    Dim message = Marshal.PtrToStructure(Of CWPSTRUCT)(lParam)
                    If message.hwnd = _functionWizardHwnd AndAlso
                       (message.message = WM_PAINT OrElse message.message = WM_WINDOWPOSCHANGED OrElse message.message = WM_NCACTIVATE) Then
                        _lookupButton.PaintLookupButton()
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine("Function wizard hook: " & ex.Message, "Error")
            End Try
            Return WinAPI.CallNextHookEx(_callWndProcHook, code, wParam, lParam)
        End Function

        Private Shared Sub RemoveLookupButton()
            If _lookupButton IsNot Nothing Then
                _lookupButton.DestroyLookupWindow()
                _lookupButton.Dispose()
                _lookupButton = Nothing
            End If
            _functionWizardHwnd = IntPtr.Zero
        End Sub

    End Class
End Namespace
