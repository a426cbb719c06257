Imports System.Runtime.InteropServices
Imports System.Text

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Windows (user32, kernel32, uxtheme) calls of the add-in (Excel's window handles, hooks, the
    ''' lookup button window). Where Windows is not there, as under Mono, each gives an empty result:
    ''' no window, no placement, nothing done.
    ''' </summary>
    Public NotInheritable Class WinAPI

        ''' <summary>
        ''' Private constructor: the class holds only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Set while the add-in sends keys to Excel, so Excel's state is not compared then.</summary>
        Public Shared SendingKeys As Boolean

        ''' <summary>
        ''' Same value as ShowWindowCommand.ShowMinimized. It can be compared with the showCmd that
        ''' GetWindowPlacement fills in.
        ''' </summary>
        Public Const SW_SHOWMINIMIZED As Integer = 2

        ''' <summary>
        ''' Sequential layout keeps the declared field order, which is how Windows lays out RECT:
        ''' four 32-bit edges. GetWindowRect fills them in screen coordinates, so width is Right
        ''' minus Left; for example, Left 100 and Right 900 give 800.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure RECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        ''' <summary>
        ''' Two 32-bit coordinates. It is nested inside WINDOWPLACEMENT and MouseHookStruct, so its
        ''' layout is part of theirs.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure POINT
            Public X As Integer
            Public Y As Integer
        End Structure

        ''' <summary>
        ''' Windows expects length to hold the structure's size before GetWindowPlacement is called.
        ''' Marshal.SizeOf gives 44 here: three Integers (12), two POINTs (16) and one RECT (16).
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure WINDOWPLACEMENT
            Public length As Integer
            Public flags As Integer
            Public showCmd As Integer
            Public minPosition As POINT
            Public maxPosition As POINT
            Public normalPosition As RECT
        End Structure

        ''' <summary>
        ''' Read from the lParam of a WH_MOUSE hook callback with Marshal.PtrToStructure. The fields
        ''' must stay in this order for the bytes to line up.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure MouseHookStruct
            Public pt As POINT
            Public hwnd As Integer
            Public wHitTestCode As Integer
            Public dwExtraInfo As Integer
        End Structure

        ''' <summary>
        ''' Passed as nCmdShow to ShowWindow. The enum marshals as its underlying Integer, so the
        ''' numbers must match the Windows values exactly.
        ''' </summary>
        Public Enum ShowWindowCommand As Integer
            Hide = 0
            Normal = 1
            ShowMinimized = 2
            Maximize = 3
            ShowNoActivate = 4
            Show = 5
            Minimize = 6
            ShowMinNoActive = 7
            ShowNA = 8
            Restore = 9
        End Enum

        ''' <summary>
        ''' The idHook values accepted by SetWindowsHookEx here.
        ''' </summary>
        Public Enum HookType As Integer
            WH_KEYBOARD = 2
            WH_MOUSE = 7
        End Enum

        ''' <summary>
        ''' Flags can be combined with Or. For example, WS_CHILD Or WS_VISIBLE gives
        ''' &amp;H50000000UI, a visible child window, which CreateWindowEx needs together with a
        ''' parent handle.
        ''' </summary>
        <Flags>
        Public Enum WindowStyles As UInteger
            WS_CHILD = &H40000000UI
            WS_VISIBLE = &H10000000UI
        End Enum

        ''' <summary>
        ''' EnumChildWindows calls this for each child window. Returning True continues the
        ''' enumeration; returning False stops it.
        ''' </summary>
        Public Delegate Function EnumWindowsProcDelegate(hWnd As IntPtr, lParam As IntPtr) As Boolean
        ''' <summary>
        ''' The delegate handed to SetWindowsHookEx must stay referenced for as long as the hook is
        ''' installed, because the unmanaged pointer does not keep it alive. A callback that
        ''' receives a negative code must pass it straight to CallNextHookEx.
        ''' </summary>
        Public Delegate Function HookProcDelegate(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

        ''' <summary>True where the Windows calls exist; elsewhere they give an empty result (no window).</summary>
        Public Shared ReadOnly IsWindows As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT

        ''' <summary>
        ''' Every wrapper checks IsWindows before touching Native. DllImport entry points are bound
        ''' only when first called, so off Windows the native libraries are never loaded.
        ''' IntPtr.Zero means "no window". GetActiveWindow covers only the calling thread's windows.
        ''' </summary>
        Public Shared Function GetActiveWindow() As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.GetActiveWindow()
        End Function

        ''' <summary>
        ''' Unlike GetActiveWindow, this returns the foreground window system-wide, whichever
        ''' process owns it.
        ''' </summary>
        Public Shared Function GetForegroundWindow() As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.GetForegroundWindow()
        End Function

        ''' <summary>
        ''' False also when Windows refuses the foreground change.
        ''' </summary>
        Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
            If Not IsWindows Then Return False
            Return Native.SetForegroundWindow(hWnd)
        End Function

        ''' <summary>
        ''' A handle can go stale once its window is destroyed, so this is the check before using a
        ''' remembered handle.
        ''' </summary>
        Public Shared Function IsWindow(hWnd As IntPtr) As Boolean
            If Not IsWindows Then Return False
            Return Native.IsWindow(hWnd)
        End Function

        ''' <summary>
        ''' uCmd is passed through unchanged. A zero result means there is no window in that
        ''' relation.
        ''' </summary>
        Public Shared Function GetWindow(hWnd As IntPtr, uCmd As UInteger) As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.GetWindow(hWnd, uCmd)
        End Function

        ''' <summary>
        ''' lpRect is filled in only when True is returned. Off Windows it is left as the caller
        ''' passed it.
        ''' </summary>
        Public Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
            If Not IsWindows Then Return False
            Return Native.GetWindowRect(hWnd, lpRect)
        End Function

        ''' <summary>
        ''' Set lpwndpl.length before calling. On False, the structure holds whatever the caller put
        ''' in it.
        ''' </summary>
        Public Shared Function GetWindowPlacement(hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean
            If Not IsWindows Then Return False
            Return Native.GetWindowPlacement(hWnd, lpwndpl)
        End Function

        ''' <summary>
        ''' The result reports whether the window was visible before the call, not whether the call
        ''' succeeded.
        ''' </summary>
        Public Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As ShowWindowCommand) As Boolean
            If Not IsWindows Then Return False
            Return Native.ShowWindow(hWnd, nCmdShow)
        End Function

        ''' <summary>
        ''' Returns the thread ID and writes the process ID into lpdwProcessId. Off Windows it
        ''' returns 0 and leaves lpdwProcessId untouched.
        ''' </summary>
        Public Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
            If Not IsWindows Then Return 0
            Return Native.GetWindowThreadProcessId(hWnd, lpdwProcessId)
        End Function

        ''' <summary>
        ''' The count excludes the terminating null, so the StringBuilder needs one more: a
        ''' 12-character title needs capacity and nMaxCount of 13.
        ''' </summary>
        Public Shared Function GetWindowTextLength(hWnd As IntPtr) As Integer
            If Not IsWindows Then Return 0
            Return Native.GetWindowTextLength(hWnd)
        End Function

        ''' <summary>
        ''' nMaxCount includes the terminator, so at most nMaxCount - 1 characters are copied.
        ''' Returns the number copied, or 0.
        ''' </summary>
        Public Shared Function GetWindowText(hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
            If Not IsWindows Then Return 0
            Return Native.GetWindowText(hWnd, lpString, nMaxCount)
        End Function

        ''' <summary>
        ''' Same buffer rule as GetWindowText. Returns 0 on failure and off Windows.
        ''' </summary>
        Public Shared Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
            If Not IsWindows Then Return 0
            Return Native.GetClassName(hWnd, lpClassName, nMaxCount)
        End Function

        ''' <summary>
        ''' Calls lpEnumFunc synchronously for each descendant window, so the delegate only has to
        ''' live for this call.
        ''' </summary>
        Public Shared Function EnumChildWindows(hWndParent As IntPtr, lpEnumFunc As EnumWindowsProcDelegate, lParam As IntPtr) As Boolean
            If Not IsWindows Then Return False
            Return Native.EnumChildWindows(hWndParent, lpEnumFunc, lParam)
        End Function

        ''' <summary>
        ''' A nonzero value blocks keyboard and mouse input and 0 unblocks it. Only the thread that
        ''' blocked input can unblock it.
        ''' </summary>
        Public Shared Function BlockInput(fBlockIt As Integer) As Boolean
            If Not IsWindows Then Return False
            Return Native.BlockInput(fBlockIt)
        End Function

        ''' <summary>
        ''' The two overloads differ in which parameter carries a string. SendMessage waits until
        ''' the target window has processed the message.
        ''' </summary>
        Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.SendMessage(hWnd, msg, wParam, lParam)
        End Function

        Public Shared Function SendMessage(hWnd As IntPtr, msg As UInteger, wParam As String, lParam As IntPtr) As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.SendMessage(hWnd, msg, wParam, lParam)
        End Function

        ''' <summary>
        ''' Returns IntPtr.Zero on failure. Native sets SetLastError, so Marshal.GetLastWin32Error
        ''' read right after this call gives the reason.
        ''' </summary>
        Public Shared Function CreateWindowEx(dwExStyle As Integer, lpClassName As String, lpWindowName As String, dwStyle As WindowStyles, x As Integer, y As Integer, nWidth As Integer, nHeight As Integer, hWndParent As IntPtr, hMenu As IntPtr, hInstance As IntPtr, lpParam As IntPtr) As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.CreateWindowEx(dwExStyle, lpClassName, lpWindowName, dwStyle, x, y, nWidth, nHeight, hWndParent, hMenu, hInstance, lpParam)
        End Function

        ''' <summary>
        ''' Windows lets only the thread that created a window destroy it.
        ''' </summary>
        Public Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
            If Not IsWindows Then Return False
            Return Native.DestroyWindow(hWnd)
        End Function

        ''' <summary>
        ''' Returns IntPtr.Zero on failure. Keep the returned handle for CallNextHookEx and
        ''' UnhookWindowsHookEx.
        ''' </summary>
        Public Shared Function SetWindowsHookEx(idHook As HookType, lpfn As HookProcDelegate, hMod As IntPtr, dwThreadId As Integer) As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.SetWindowsHookEx(idHook, lpfn, hMod, dwThreadId)
        End Function

        ''' <summary>
        ''' Call this with the handle from SetWindowsHookEx before releasing the hook delegate.
        ''' </summary>
        Public Shared Function UnhookWindowsHookEx(hhk As IntPtr) As Boolean
            If Not IsWindows Then Return False
            Return Native.UnhookWindowsHookEx(hhk)
        End Function

        ''' <summary>
        ''' Forwards the event to the next hook in the chain. The hook procedure should return this
        ''' result unless it consumes the event.
        ''' </summary>
        Public Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
            If Not IsWindows Then Return IntPtr.Zero
            Return Native.CallNextHookEx(hhk, nCode, wParam, lParam)
        End Function

        ''' <summary>
        ''' The native thread ID, which differs from the managed ManagedThreadId; this is the kind
        ''' of ID SetWindowsHookEx expects as dwThreadId.
        ''' </summary>
        Public Shared Function GetCurrentThreadId() As Integer
            If Not IsWindows Then Return 0
            Return Native.GetCurrentThreadId()
        End Function

        ''' <summary>
        ''' Nonzero when visual styles are active. Returns 0 off Windows.
        ''' </summary>
        Public Shared Function IsThemeActive() As Integer
            If Not IsWindows Then Return 0
            Return Native.IsThemeActive()
        End Function

        ''' <summary>The Windows calls themselves.</summary>
        Private NotInheritable Class Native
            ''' <summary>
            ''' Each declaration is bound on its first call and is reached only through the
            ''' IsWindows-guarded wrappers above.
            ''' </summary>
            <DllImport("user32.dll")> Friend Shared Function GetActiveWindow() As IntPtr
            End Function

            <DllImport("user32.dll")> Friend Shared Function GetForegroundWindow() As IntPtr
            End Function

            <DllImport("user32.dll")> Friend Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function IsWindow(hWnd As IntPtr) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function GetWindow(hWnd As IntPtr, uCmd As UInteger) As IntPtr
            End Function

            <DllImport("user32.dll")> Friend Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function GetWindowPlacement(hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As ShowWindowCommand) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
            End Function

            ''' <summary>
            ''' CharSet.Auto picks the Unicode entry point on Windows NT, so text is marshalled as
            ''' UTF-16.
            ''' </summary>
            <DllImport("user32.dll", CharSet:=CharSet.Auto)> Friend Shared Function GetWindowTextLength(hWnd As IntPtr) As Integer
            End Function

            <DllImport("user32.dll", CharSet:=CharSet.Auto)> Friend Shared Function GetWindowText(hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
            End Function

            <DllImport("user32.dll", CharSet:=CharSet.Auto)> Friend Shared Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
            End Function

            <DllImport("user32.dll")> Friend Shared Function EnumChildWindows(hWndParent As IntPtr, lpEnumFunc As EnumWindowsProcDelegate, lParam As IntPtr) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function BlockInput(fBlockIt As Integer) As Boolean
            End Function

            <DllImport("user32.dll", CharSet:=CharSet.Auto)> Friend Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
            End Function

            <DllImport("user32.dll", CharSet:=CharSet.Auto)> Friend Shared Function SendMessage(hWnd As IntPtr, msg As UInteger, wParam As String, lParam As IntPtr) As IntPtr
            End Function

            ''' <summary>
            ''' SetLastError makes the marshaller save the Windows error code, which is what lets
            ''' GetLastWin32Error report why the window was not created.
            ''' </summary>
            <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> Friend Shared Function CreateWindowEx(dwExStyle As Integer, lpClassName As String, lpWindowName As String, dwStyle As WindowStyles, x As Integer, y As Integer, nWidth As Integer, nHeight As Integer, hWndParent As IntPtr, hMenu As IntPtr, hInstance As IntPtr, lpParam As IntPtr) As IntPtr
            End Function

            <DllImport("user32.dll")> Friend Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function SetWindowsHookEx(idHook As HookType, lpfn As HookProcDelegate, hMod As IntPtr, dwThreadId As Integer) As IntPtr
            End Function

            <DllImport("user32.dll")> Friend Shared Function UnhookWindowsHookEx(hhk As IntPtr) As Boolean
            End Function

            <DllImport("user32.dll")> Friend Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
            End Function

            <DllImport("kernel32.dll")> Friend Shared Function GetCurrentThreadId() As Integer
            End Function

            ''' <summary>
            ''' Imported from uxtheme.dll rather than user32.
            ''' </summary>
            <DllImport("uxtheme.dll")> Friend Shared Function IsThemeActive() As Integer
            End Function
        End Class

    End Class

End Namespace
