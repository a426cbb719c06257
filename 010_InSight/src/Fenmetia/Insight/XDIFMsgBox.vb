Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class XDIFMsgBox

    ' Modal reference
    Private Shared _instance As XDIFMsgBox

    ' Title as maintained in Window
    ' Can be changed at run time to allow different titles for calling functions
    Public Shared Property Title As String

    Private Shared _ex As Exception
    Private Shared _mainMessageCount As Integer

    Private Shared syncLockObject As New Object

    Private Shared _dispatcher As Dispatcher

    ''' <summary>
    ''' One cached delegate serves both Invoke and BeginInvoke.
    ''' </summary>
    Private Shared ReadOnly _showImplDelegate As New ShowExDelegateSub(AddressOf ShowImpl)

    ' Called at First use of OK Form
    ' and must be called prior to initating a new window from another excel instance
    Public Shared Property ShowOnThread() As Threading.Thread
        Get
            If _dispatcher Is Nothing Then
                Return Threading.Thread.CurrentThread
            Else
                Return _dispatcher.Thread
            End If
        End Get
        Set(value As Threading.Thread)
            ' Changing the thread drops the cached form, so the next one is created on the new
            ' dispatcher's thread. Dispatcher.FromThread returns Nothing for a thread without a
            ' dispatcher, and ShowEx then runs on the caller's thread.
            If _dispatcher Is Nothing OrElse Not _dispatcher.Thread.Equals(value) Then
                If Threading.Thread.CurrentThread.Equals(value) Then
                    _dispatcher = Dispatcher.CurrentDispatcher
                Else
                    _dispatcher = Dispatcher.FromThread(value)
                End If
                _instance = Nothing
            End If
        End Set
    End Property

    Private Shared Function GetInstance() As XDIFMsgBox
        If _instance Is Nothing Then
            _instance = New XDIFMsgBox()
        End If
        Return _instance
    End Function

    ''' <summary>
    ''' Returns whether or not a DialogMessage window is currently shown.  Used to prevent
    ''' multiple message windows from appearing at once.
    ''' </summary>
    Public Shared ReadOnly Property IsShowing As Boolean
        Get
            ' IsHandleCreated is checked first, so a form that was constructed but never shown
            ' reports False.
            Return _instance IsNot Nothing AndAlso _instance.IsHandleCreated AndAlso _instance.Visible
        End Get
    End Property

    ''' <summary>
    ''' Shows a message in a Dialog. 
    ''' </summary>
    ''' <param name="message">Message to shown on the dialog.</param>
    Public Shared Sub ShowMsg(message As String)
        If message Is Nothing Then
            Throw New ArgumentNullException(NameOf(message))
        End If

        ShowMsg(message, Nothing)
    End Sub

    ''' <summary>
    ''' Shows a message in a Dialog. 
    ''' </summary>
    ''' <param name="message">Message to be shown on the dialog.</param>
    Public Shared Sub ShowMsg(message As String, ex As Exception)
        If message Is Nothing Then
            Throw New ArgumentNullException(NameOf(message))
        End If

        ShowEx(New InsightException(message, ex), 1)
    End Sub

    ' Show an exception in a task modal dialog.
    ' The dialog will remain up until the OK button is clicked, or this Message Box is closed.

    Public Shared Sub ShowEx(ex As Exception)
        ShowEx(ex, 1)
    End Sub

    Public Shared Sub ShowEx(ex As Exception, mainMessageCount As Integer)
        ShowEx(ex, mainMessageCount, False)
    End Sub

    Public Delegate Sub ShowExDelegateSub(message As Exception, mainMessageCount As Integer, async As Boolean)

    Private Shared Sub ShowEx(ex As Exception, mainMessageCount As Integer, async As Boolean)
        ' Callers on another thread wait here until the open dialog closes. Show resets this
        ' handle before ShowDialog and sets it again afterwards, so cross-thread messages queue
        ' behind the current one.
        ' Mono's dispatcher runs no work sent from another thread (its Invoke is not implemented),
        ' so there the message box moves to the caller's thread.
        If _dispatcher IsNot Nothing AndAlso Not _dispatcher.CheckAccess AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
            ShowOnThread = Threading.Thread.CurrentThread
        End If
        If _dispatcher IsNot Nothing AndAlso Not _dispatcher.CheckAccess Then
            If Globals.MsgBoxEventWaitHandle.WaitOne Then
                If async Then
                    _dispatcher.BeginInvoke(_showImplDelegate, ex, mainMessageCount, async)
                Else
                    _dispatcher.Invoke(_showImplDelegate, ex, mainMessageCount, async)
                End If
            End If
        Else ' currentThread has the rights on the _dispatcher, so we can work directly with the variables
            ' The caller already runs on the dispatcher thread, or no dispatcher is set, so the
            ' Excel handle is refreshed and the dialog shown on this thread.
            UpdateExcelHandle()
            ShowImpl(ex, mainMessageCount, async)

        End If
    End Sub

    Public Shared Sub ShowExAsync(ex As Exception)
        ShowExAsync(ex, 1)
    End Sub

    Private Shared Sub UpdateExcelHandle()
        Try
            ExcelWindow.Handle = New IntPtr(ExcelProviders.Application.Hwnd)
        Catch ex As InvalidComObjectException
            Trace.WriteLine("Warning - XDIFMessageBox shown but ExcelProvider Application Object is at this point an Invalid ComObject.", "Error")
        End Try
    End Sub

    Public Shared Sub ShowExAsync(ex As Exception, mainMessageCount As Integer)
        ShowEx(ex, mainMessageCount, True)
    End Sub

    Private Shared Sub ShowImpl(message As Exception, mainMessageCount As Integer, async As Boolean)
        ' While _ex is set, a dialog is already showing and the new message is dropped. Only
        ' FormClosed, or a failed show, clears it again.
        If _ex Is Nothing Then
            SyncLock syncLockObject
                If _ex Is Nothing Then
                    Try
                        _ex = message
                        _mainMessageCount = mainMessageCount
                        ' The async path shows the form on a new thread, so this lock is released
                        ' at once. _ex still blocks further messages until the form closes.
                        If async Then
                            Dim thread As New Threading.Thread(AddressOf Show)
                            thread.Start()
                        Else
                            Show()
                        End If

                    Catch
                        ' Clearing _ex here stops a failed show from blocking every later message.
                        _ex = Nothing
                        Throw
                    End Try
                End If
            End SyncLock
        End If
    End Sub

    Protected Shared Sub Show()

        Dim errInfo As New ErrorInfo(_ex, _mainMessageCount)

        Dim errorMessage = errInfo.GetErrorMessageText()
        Dim detailMessage = errInfo.GetErrorDetailText()

        Trace.WriteLine(detailMessage, "Error")

        Dim ret As DialogResult

        Dim frmMsgBox = GetInstance()
        frmMsgBox.Text = Title
        frmMsgBox.MessageLabel.Text = errorMessage

        Dim detailLines As New List(Of String)
        ' Split at the line feed. Trim then strips a leftover carriage return, so "a" CR LF "b"
        ' becomes "a" and "b".
        For Each s As String In detailMessage.Split(ControlChars.Lf)
            detailLines.Add(s.Trim())
        Next
        frmMsgBox.DetailTextbox.Lines = detailLines.ToArray()
        frmMsgBox.DetailsButton.Visible = frmMsgBox.DetailTextbox.Lines.Length > 0

        ' Set focus, so to ensure orphaned windows are avoided.

        ExcelWindow.FocusExcel()

        'Get current Process Handle and set that as the parent
        Dim hWnd As IntPtr = Fenmetia.Insight.WinAPI.GetActiveWindow

        Try
            'Note the option ShowInTaskBar False has been set on the form to prevent the undesired behavior desribed here:
            'http://www.vbforums.com/showthread.php?248853-Hows-the-MDI-MS-Excel-MDI-Child-form-Work!&p=1207843#post1207843
            Globals.MsgBoxEventWaitHandle.Reset()
            ' The owner is chosen in this order: the active window, then the Excel window if it is
            ' still valid, then no owner.
            If hWnd <> New IntPtr(0) Then
                ret = frmMsgBox.ShowDialog(New Win32Window(hWnd))
            ElseIf WinAPI.IsWindow(ExcelWindow.Handle) Then
                ret = frmMsgBox.ShowDialog(ExcelWindow.GetWin32Window)
            Else
                ret = frmMsgBox.ShowDialog()
            End If
        Finally
            ' This is set in Finally, so waiting callers are released even if ShowDialog throws.
            Globals.MsgBoxEventWaitHandle.Set()
        End Try

        frmMsgBox = Nothing

        ' With no dialog result, the same form is reused on the next show. Otherwise a new form is
        ' created.
        If ret <> DialogResult.None Then
            _instance = Nothing
        End If
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        ' In the synchronous path, ShowImpl still holds this lock while ShowDialog runs on the
        ' same thread. Monitor locks are reentrant, so this click does not deadlock.
        SyncLock syncLockObject
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End SyncLock
    End Sub

    Private Sub XDIFMsgBox_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        _ex = Nothing
    End Sub
    Private Sub XDIFMsgBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form is capped at 90% of the working area, so 1920x1040 becomes 1728x936.
        Me.MaximumSize = New Size(CInt(SystemInformation.WorkingArea.Width * 0.9), CInt(SystemInformation.WorkingArea.Height * 0.9))
        Form_Center.Center(Me, Me.DefaultSize)
        Me.BringToFront()
        Me.Activate()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles DetailsButton.Click
        If DetailTextbox.Visible Then
            DetailTextbox.Visible = False
            DetailsButton.Image = My.Resources.DownArrow
        Else
            DetailTextbox.Visible = True
            DetailsButton.Image = My.Resources.UpArrow
        End If
    End Sub

    ''' <summary>
    ''' Shows a message in a Dialog. 
    ''' </summary>
    ''' <param name="message">Message to be shown on the dialog.</param>
    Public Shared Sub ShowMsgAsync(message As String)
        ShowExAsync(New InsightException(message))
    End Sub

    'Every now and then this is needed to set the focus to the previous Dialog Box on the Excel Screen...
    Private Sub XDIFMsgBox_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
        If Not IsNothing(ExcelWindow.Handle) Then
            Dim hWndMaster As IntPtr = WinAPI.GetWindow(ExcelWindow.Handle, 0)
            WinAPI.SetForegroundWindow(hWndMaster)
        End If
    End Sub
End Class

''' <summary>
''' The message count is fixed at 1. The detail text is the context information, a blank line, the
''' exception type and message, then the stack trace.
''' </summary>
Public NotInheritable Class UnhandledErrorInfo
    Inherits ErrorInfo

    Public Sub New(ex As Exception)
        MyBase.New(ex, 1)
    End Sub

    Public Overrides Function GetErrorDetailText() As String
        Return String.Format("{0}{1}{2}", TraceHelper.GetContextInformationText(), Environment.NewLine, Environment.NewLine) +
            String.Format("Exception Information:{0}", Environment.NewLine) +
            String.Format("{0}: {1}{2}", Exception.GetType(), Exception.Message, Environment.NewLine) +
             GetStackTrace(False)
    End Function
End Class
End Namespace
