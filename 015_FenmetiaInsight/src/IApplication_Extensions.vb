Imports System.ComponentModel
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IApplication_Extensions
''' <summary>
''' ThisApplication.NativeWindow is not reliable. It frequently returns the wrong value for the Excel window. This
''' method tests for that possibility, and returns a better value. The drawback is that this method cannot find the
''' instance of Excel that is being used by the server -- if Excel is running as a server.
''' </summary>
  <EditorBrowsable(EditorBrowsableState.Always), Runtime.CompilerServices.Extension()>
  Public Function NativeWindow(target As IApplication) As System.Windows.Forms.NativeWindow
    Dim nw As New System.Windows.Forms.NativeWindow

    Dim hwnd = CType(target.Hwnd, IntPtr)
    ' A NullReferenceException from AssignHandle is swallowed only when the handle ended up
    ' assigned anyway. Any other failure reaches the caller, so a returned window always holds the
    ' Excel handle.
    Try
      nw.AssignHandle(hwnd)
    Catch e As NullReferenceException When nw.Handle = hwnd
      'ignore the error if this is the right handle
    End Try

    Return nw

  End Function
''' <summary>
''' A window to parent a form to.
''' </summary>
''' <remarks>Use this with the Show(ByVal System.Windows.Forms.IWin32Window) overload of Form.</remarks>
  <EditorBrowsable(EditorBrowsableState.Always)>
  Public Function Win32Window(target As IApplication) As System.Windows.Forms.IWin32Window

    ' The constructor overload is chosen by the type of Hwnd: IntPtr, or Int32 widened to IntPtr.
    Return New W32Window(target.Hwnd)

  End Function
  ''' <summary>
  ''' This class only stores the handle. Unlike NativeWindow.AssignHandle, it does not hook the
  ''' window's messages, so it is enough for use as a form owner.
  ''' </summary>
  Private Class W32Window : Implements System.Windows.Forms.IWin32Window
    Private _hwnd As IntPtr
    Public Sub New(ByVal hwnd As IntPtr)
      _hwnd = hwnd
    End Sub
    Public Sub New(ByVal hwnd As Int32)
      _hwnd = New IntPtr(hwnd)
    End Sub
    Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
      Get
        Return _hwnd
      End Get
    End Property
  End Class
End Module
End Namespace
