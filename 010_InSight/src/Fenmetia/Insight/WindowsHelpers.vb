' Answers questions about the current Windows session and this process's windows: whether the user
' is an administrator or needs elevation, whether the foreground window belongs to this process, a
' window's title text, and whether forms are open. The focus checks chain together: WaitForFocus
' polls ProcessHasFocus, which takes the foreground window and compares its owning process id
' through IsWindowForProcess. No state is kept between calls.
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text

Namespace Fenmetia.Insight
Public Class WindowsHelpers
    Public Shared Function IsAdmin() As Boolean
        Dim id As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim princ As New WindowsPrincipal(id)
        Return princ.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Shared Function ElevationRequired() As Boolean
        ' True only on the NT platform with major version 6 or higher, and only when the current
        ' user is not in the Administrators role.
        Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6 AndAlso Not IsAdmin()
    End Function

    Public Shared Sub WaitForFocus()
        Dim processId As Integer
        processId = Process.GetCurrentProcess.Id
        ' Polls every millisecond with no timeout, returning only once the foreground window
        ' belongs to this process.
        Do
            Threading.Thread.Sleep(1)
        Loop While ProcessHasFocus(processId) = False
    End Sub
    Public Shared Function ProcessHasFocus() As Boolean
        Return ProcessHasFocus(Process.GetCurrentProcess.Id)
    End Function
    Public Shared Function ProcessHasFocus(processId As Integer) As Boolean
        Dim hWnd As IntPtr
        Dim ret As Boolean
        hWnd = WinAPI.GetForegroundWindow
        ret = False
        ' A zero handle means no foreground window, which counts as not focused.
        If hWnd <> System.IntPtr.Zero AndAlso IsWindowForProcess(hWnd, processId) Then ret = True
        Return ret
    End Function

    Public Shared Function IsWindowForProcess(hWnd As IntPtr, processId As Integer) As Boolean
        Dim pid As Integer

        WinAPI.GetWindowThreadProcessId(hWnd, pid)
        If pid = processId Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function GetWindowTitleFromHWnd(ByVal hwnd As IntPtr) As String
        Dim len As Integer = WinAPI.GetWindowTextLength(hwnd)

        ' The reported length excludes the terminating null, so a title "Book1" of length 5 needs
        ' a capacity of 6.
        Dim sb As New StringBuilder(len + 1)
        WinAPI.GetWindowText(hwnd, sb, len + 1)

        Return sb.ToString()
    End Function

    Public Shared Function IsModalWindowOpen() As Boolean
        Return Application.OpenForms().Cast(Of Form).Any(Function(f) f.Modal)
    End Function

    ''' <summary>
    ''' Determines whether at least one Different Win Form Open, than designated excemptions
    ''' </summary>
    ''' <param name="exceptOfTypes">Array of types that should not be considered here.</param>
    ''' <returns>True when at least one window is open that is not of any of the types given in the except for types array.</returns>
    Public Shared Function IsSmartViewWindowOpen(Optional exceptOfTypes As Type() = Nothing) As Boolean
        For Each form In System.Windows.Forms.Application.OpenForms()
            ' Contains compares exact types, so a form derived from an excluded type still counts;
            ' with no list, any open form returns True.
            If exceptOfTypes Is Nothing OrElse Not exceptOfTypes.Contains(form.GetType) Then 'Win Form
                Return True
            End If
        Next
        Return False
    End Function

End Class
End Namespace
