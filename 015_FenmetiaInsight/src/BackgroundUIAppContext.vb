' Runs a Windows Forms message loop on a task started once on demand, and publishes that loop's
' thread through BackgroundUIThread and XDIFMsgBox.ShowOnThread.
Imports System.Threading

Namespace Fenmetia.Insight
Class BackgroundUIAppContext
    Inherits ApplicationContext

    Friend Shared Property BackgroundUIThread As Thread
    Private Shared _backgroundTask As Task
    Private Shared slock As New Object

    Friend Shared Sub EnsureBackgroundTask()
        If _backgroundTask Is Nothing Then
            SyncLock slock
                ' The check is repeated inside the lock so that two concurrent callers still start
                ' only one task.
                If _backgroundTask Is Nothing Then
                    _backgroundTask = New Task(Sub() Main(Nothing))
                    _backgroundTask.Start()
                End If
            End SyncLock
        End If
    End Sub

    Private Sub New()
        PleaseWait.Init()
    End Sub

    <STAThread()>
    Public Shared Sub Main(ByVal args As String())
        Dim context = New BackgroundUIAppContext()
        Thread.CurrentThread.Name = "Insight Background UI Thread"
        BackgroundUIThread = Thread.CurrentThread
        XDIFMsgBox.ShowOnThread = BackgroundUIThread
        ' Application.Run blocks until the context exits, so the task stays running for as long as
        ' the loop does.
        Application.Run(context)
    End Sub
End Class
End Namespace
