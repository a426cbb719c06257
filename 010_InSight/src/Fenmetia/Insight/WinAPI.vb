Imports System.Runtime.InteropServices
Imports System.Text

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Windows (user32, kernel32, uxtheme) calls of the add-in. They are made only on Windows paths
    ''' (Excel's window handles); elsewhere the handles are zero and the calls are not reached.
    ''' </summary>
    Public NotInheritable Class WinAPI

        Private Sub New()
        End Sub

        ''' <summary>Set while the add-in sends keys to Excel, so Excel's state is not compared then.</summary>
        Public Shared SendingKeys As Boolean

        Public Const SW_SHOWMINIMIZED As Integer = 2

        <StructLayout(LayoutKind.Sequential)>
        Public Structure RECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure POINT
            Public X As Integer
            Public Y As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure WINDOWPLACEMENT
            Public length As Integer
            Public flags As Integer
            Public showCmd As Integer
            Public minPosition As POINT
            Public maxPosition As POINT
            Public normalPosition As RECT
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure MouseHookStruct
            Public pt As POINT
            Public hwnd As Integer
            Public wHitTestCode As Integer
            Public dwExtraInfo As Integer
        End Structure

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

        Public Enum HookType As Integer
            WH_KEYBOARD = 2
            WH_MOUSE = 7
        End Enum

        <Flags>
        Public Enum WindowStyles As UInteger
            WS_CHILD = &H40000000UI
            WS_VISIBLE = &H10000000UI
        End Enum

        Public Delegate Function EnumWindowsProcDelegate(hWnd As IntPtr, lParam As IntPtr) As Boolean
        Public Delegate Function HookProcDelegate(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

        <DllImport("user32.dll")> Public Shared Function GetActiveWindow() As IntPtr
        End Function

        <DllImport("user32.dll")> Public Shared Function GetForegroundWindow() As IntPtr
        End Function

        <DllImport("user32.dll")> Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function IsWindow(hWnd As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function GetWindow(hWnd As IntPtr, uCmd As UInteger) As IntPtr
        End Function

        <DllImport("user32.dll")> Public Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function GetWindowPlacement(hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As ShowWindowCommand) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Shared Function GetWindowTextLength(hWnd As IntPtr) As Integer
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Shared Function GetWindowText(hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Shared Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
        End Function

        <DllImport("user32.dll")> Public Shared Function EnumChildWindows(hWndParent As IntPtr, lpEnumFunc As EnumWindowsProcDelegate, lParam As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function BlockInput(fBlockIt As Integer) As Boolean
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Shared Function SendMessage(hWnd As IntPtr, msg As UInteger, wParam As String, lParam As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> Public Shared Function CreateWindowEx(dwExStyle As Integer, lpClassName As String, lpWindowName As String, dwStyle As WindowStyles, x As Integer, y As Integer, nWidth As Integer, nHeight As Integer, hWndParent As IntPtr, hMenu As IntPtr, hInstance As IntPtr, lpParam As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll")> Public Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function SetWindowsHookEx(idHook As HookType, lpfn As HookProcDelegate, hMod As IntPtr, dwThreadId As Integer) As IntPtr
        End Function

        <DllImport("user32.dll")> Public Shared Function UnhookWindowsHookEx(hhk As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll")> Public Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll")> Public Shared Function GetCurrentThreadId() As Integer
        End Function

        <DllImport("uxtheme.dll")> Public Shared Function IsThemeActive() As Integer
        End Function

    End Class

End Namespace
