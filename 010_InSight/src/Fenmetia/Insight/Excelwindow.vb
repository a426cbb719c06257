' Keeps the Excel main window handle and a UI synchronization context in shared state and derives
' window geometry from that handle. Each edge function reads the window rectangle afresh, so
' Width, Height and the centre values make several separate calls. UpdateHandle reloads the handle
' from the Excel application, and GetWin32Window does this when the stored handle no longer names
' a window. SynchronizationContext returns Nothing until InitialiseSynchronisationContext has run.
Imports System.Threading
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class ExcelWindow

    Private Shared _handle As IntPtr
    Private Shared _syncContext As SynchronizationContext

    '''<summary>
    ''' Gets or sets the window handle for the Excel application.  
    ''' </summary>
    Public Overloads Shared Property Handle() As IntPtr
        Get
            Return _handle
        End Get
        Set(value As IntPtr)
            If _handle <> value Then
                _handle = value
            End If
        End Set
    End Property

    '''<summary>
    ''' Gets the synchronization context for the Excel application.  Synchronization
    ''' context may be used to post or send delegates for execution from within the Excel
    ''' application's apartment space.
    ''' </summary>
    Public Shared ReadOnly Property SynchronizationContext() As SynchronizationContext
        Get
            Return _syncContext
        End Get
    End Property

    Public Shared Function Bottom() As Integer
        Dim pRect As New WinAPI.RECT
        WinAPI.GetWindowRect(Handle, pRect)
        Return pRect.Bottom
    End Function

    Public Shared Function CentreX() As Integer
        ' Width() / 2 is floating division, so the sum is a Double rounded to Integer on return,
        ' half to even: Left 100 and Width 301 give 250.5, which returns 250.
        Return Left() + (Width() / 2)
    End Function

    Public Shared Function CentreY() As Integer
        Return Top() + (Height() / 2)
    End Function

    Public Shared Sub FocusExcel()
        Dim winPlacement As WinAPI.WINDOWPLACEMENT = Nothing
        WinAPI.GetWindowPlacement(ExcelWindow.Handle, winPlacement)

        ' Only a minimised window is restored, so a maximised or normal window keeps its state
        ' before being brought forward.
        If winPlacement.showCmd = WinAPI.SW_SHOWMINIMIZED Then
            WinAPI.ShowWindow(ExcelWindow.Handle, WinAPI.ShowWindowCommand.Restore)
        End If

        WinAPI.SetForegroundWindow(ExcelWindow.Handle)
    End Sub

    Public Shared Function GetNativeWindow() As System.Windows.Forms.NativeWindow
        ' The NativeWindow wraps the existing Excel handle so it can be passed as a dialog owner,
        ' as the message box does.
        Dim win As NativeWindow = New NativeWindow
        win.AssignHandle(ExcelWindow.Handle)
        Return win
    End Function

    Public Shared Function GetWin32Window() As IWin32Window
        Dim win As New Win32Window(ExcelWindow.Handle)
        ' A stored handle can point at a window that no longer exists; the handle is reloaded from
        ' Excel once and the wrapper rebuilt without a second check.
        If Not win.IsValid Then
            ExcelWindow.UpdateHandle()
            win = New Win32Window(ExcelWindow.Handle)
        End If
        Return win
    End Function

    Public Shared Function Height() As Integer
        ' Bottom and Top each read the rectangle separately, so a window moving between the calls
        ' can skew the height.
        Return ExcelWindow.Bottom - ExcelWindow.Top
    End Function

    Public Shared Function Left() As Integer
        Dim pRect As New WinAPI.RECT
        WinAPI.GetWindowRect(Handle, pRect)
        Return pRect.Left
    End Function

    Public Shared Function Right() As Integer
        Dim pRect As New WinAPI.RECT
        WinAPI.GetWindowRect(Handle, pRect)
        Return pRect.Right
    End Function

    Public Shared Function Top() As Integer
        Dim pRect As New WinAPI.RECT
        WinAPI.GetWindowRect(Handle, pRect)
        Return pRect.Top
    End Function

    Public Shared Sub UpdateHandle()
        Handle = New IntPtr(ExcelProviders.Application.Hwnd)
    End Sub

    Public Shared Function Width() As Integer
        Return ExcelWindow.Right() - ExcelWindow.Left()
    End Function

    Public Shared Sub InitialiseSynchronisationContext()
        ' Each call takes the calling thread's current context; only when none is installed is a
        ' Windows Forms context created for that thread.
        _syncContext = SynchronizationContext.Current
        If _syncContext Is Nothing Then
            _syncContext = New WindowsFormsSynchronizationContext
        Else
            ' do nothing - this will get called many times so there is no need to set this repeatedly
        End If
    End Sub
End Class

Public Class Win32Window
    Implements IWin32Window

    Private _hwnd As IntPtr

    ''' <summary>
    ''' Accepts the handle as an Integer, as the Excel application reports Hwnd.
    ''' </summary>
    Public Sub New(ByVal hwnd As Integer)
        _hwnd = New IntPtr(hwnd)
    End Sub

    Public Sub New(ByVal hwnd As IntPtr)
        _hwnd = hwnd
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
        Get
            Return _hwnd
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean
        Get
            ' Asks Windows whether the handle still identifies an existing window.
            Return WinAPI.IsWindow(_hwnd)
        End Get
    End Property

End Class
End Namespace
