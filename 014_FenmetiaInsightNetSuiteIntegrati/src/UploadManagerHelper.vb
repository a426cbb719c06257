' Turns upload-manager events into ProgressReport updates and passes cancellation back to the
' manager. SetProgressEvents attaches one lambda per event, and each lambda closes over the
' caller's progress sink and, for cancellable events, the token. Those cancellable handlers copy
' IsCancellationRequested into e.Cancel before reporting. Reports move from a marquee while
' connecting, through per-sheet preparation percentages, to marquee-style upload messages. The
' lambdas are not stored, so the handlers cannot be detached with RemoveHandler, and calling
' SetProgressEvents twice on one manager makes each event report twice.
Imports System.ComponentModel
Imports System.Threading

Friend Class UploadManagerHelper
    ''' <summary>
    ''' Cancelled, Prepared and Uploaded receive no token because their handlers only report.
    ''' </summary>
    Public Shared Sub SetProgressEvents(uploadManager As UploadManager, progress As IProgress(Of ProgressReport), cancellationToken As CancellationToken)
        AddHandler uploadManager.Connecting,
            Sub(sender, e) UploadManager_Connecting(sender, e, progress, cancellationToken)
        AddHandler uploadManager.Cancelled,
            Sub(sender, e) UploadManager_Cancelled(sender, e, progress)
        AddHandler uploadManager.Preparing,
            Sub(sender, e) UploadManager_Preparing(sender, e, progress, cancellationToken)
        AddHandler uploadManager.PreparationProgressChanged,
            Sub(sender, e) UploadManager_PreparationProgress(sender, e, progress, cancellationToken)
        AddHandler uploadManager.Prepared,
            Sub(sender, e) UploadManager_Prepared(sender, e, progress)
        AddHandler uploadManager.Uploading,
            Sub(sender, e) UploadManager_Uploading(sender, e, progress, cancellationToken)
        AddHandler uploadManager.BatchUploading,
            Sub(sender, e) UploadManager_BatchUploading(sender, e, progress, cancellationToken)
        AddHandler uploadManager.BatchUploaded,
            Sub(sender, e) UploadManager_BatchUploaded(sender, e, progress, cancellationToken)
        AddHandler uploadManager.Uploaded,
            Sub(sender, e) UploadManager_Uploaded(sender, e, progress)
        AddHandler uploadManager.PreparationProgressComplete,
            Sub(sender, e) UploadManager_PreparationComplete(sender, e, progress, cancellationToken)
    End Sub

    Private Shared Sub UploadManager_Cancelled(sender As Object, e As EventArgs, progressIndicator As IProgress(Of ProgressReport))
        ' Blanks Message2 alongside the cancelling message.
        progressIndicator.Report(New ProgressReport() With {.Message = My.Resources.Messages.Cancelling, .Message2 = ""})
    End Sub

    Private Shared Sub UploadManager_Connecting(sender As Object, e As CancelEventArgs, progressIndicator As IProgress(Of ProgressReport), cts As CancellationToken)
        ' The token is read afresh on each event, so a cancellation requested between events is
        ' passed on at the next one.
        e.Cancel = cts.IsCancellationRequested
        ' The marquee style shows progress of unknown length while connecting.
        progressIndicator.Report(New ProgressReport() With {.Title = My.Resources.Messages.Connecting_To_Netsuite, .Message = "", .Style = ProgressBarStyle.Marquee})
    End Sub

    Private Shared Sub UploadManager_Preparing(sender As Object, e As PreparingEventArgs, progressIndicator As IProgress(Of ProgressReport), cts As CancellationToken)
        e.Cancel = cts.IsCancellationRequested
        ' Each sheet starts at 0 percent, and the counter shows the index as given, for example "2
        ' of 5".
        UpdatePreparingStatus(progressIndicator, e.SheetName, e.SheetIndex, e.SheetCount, 0)
    End Sub

    Private Shared Sub UploadManager_PreparationComplete(sender As Object, e As ProgressCompleteEventArgs, progressIndicator As IProgress(Of ProgressReport), cts As CancellationToken)
        e.Cancel = cts.IsCancellationRequested
        Dim title As String = "Uploaded"
        ' Fills the bar to 100 of 100.
        progressIndicator.Report(New ProgressReport() With {.Message = title, .Style = ProgressBarStyle.Blocks, .Value = 100, .Total = 100})
    End Sub

    Private Shared Sub UploadManager_PreparationProgress(sender As Object, e As ProgressChangedEventArgs, progressIndicator As IProgress(Of ProgressReport), cts As CancellationToken)
        e.Cancel = cts.IsCancellationRequested
        ' The / operator yields a Double, so the integer counts are not truncated. Math.Round
        ' rounds halves to even, so item 3 of 8 (37.5) gives 38 and item 1 of 8 (12.5) gives 12.
        Dim percentage As Double = Math.Round(e.ItemIndex / e.ItemCount * 100)
        UpdatePreparingStatus(progressIndicator, e.SheetName, e.SheetIndex, e.SheetCount, percentage)
    End Sub

    Private Shared Sub UpdatePreparingStatus(progressIndicator As IProgress(Of ProgressReport), sheetName As String, sheetIndex As Integer, sheetCount As Integer, percentage As Double)
        Dim title = $"Processing '{sheetName}'"
        Dim message2 = $"{sheetIndex} of {sheetCount}"
        Dim message = "Fetching data from NetSuite"
        ' Total is fixed at 100 so Value reads as a percentage. CInt is exact here because both
        ' callers pass whole numbers.
        progressIndicator.Report(New ProgressReport() With {.Title = title, .Message = message, .Message2 = message2, .Style = ProgressBarStyle.Blocks, .Value = CInt(percentage), .Total = 100})
    End Sub

    Private Shared Sub UploadManager_Prepared(sender As Object, e As CompletedEventArgs, progressIndicator As IProgress(Of ProgressReport))
        progressIndicator.Report(New ProgressReport() With {.Message = "Fetching NetSuite Data Complete", .Style = ProgressBarStyle.Blocks, .Value = 100, .Total = 100})
    End Sub

    Private Shared Sub UploadManager_Uploading(sender As Object, e As UploadingEventArgs, progressIndicator As IProgress(Of ProgressReport), cts As CancellationToken)
        e.Cancel = cts.IsCancellationRequested
        Dim title = $"Attempting Upload"
        ' Resets Value to 0 and switches to a marquee, since upload progress is not reported as a
        ' percentage.
        progressIndicator.Report(New ProgressReport() With {.Message = title, .Message2 = "", .Style = ProgressBarStyle.Marquee, .Value = 0, .Total = 100})
    End Sub

    Private Shared Sub UploadManager_BatchUploading(sender As Object, e As UploadBatchUploadingEventArgs, progressIndicator As IProgress(Of ProgressReport), cts As CancellationToken)
        e.Cancel = cts.IsCancellationRequested
        Dim title = $"Attempting Upload"
        ' Reported once per batch; no batch count or position is shown.
        progressIndicator.Report(New ProgressReport() With {.Message = title, .Style = ProgressBarStyle.Marquee})
    End Sub

    Private Shared Sub UploadManager_BatchUploaded(sender As Object, e As UploadBatchUploadedEventArgs, progressIndicator As IProgress(Of ProgressReport), cts As CancellationToken)
        ' Only passes on cancellation; no progress is reported when a batch finishes.
        e.Cancel = cts.IsCancellationRequested
    End Sub

    Private Shared Sub UploadManager_Uploaded(sender As Object, e As UploadedEventArgs, progressIndicator As IProgress(Of ProgressReport))
        ' Keeps the marquee style and sets no Value or Total.
        progressIndicator.Report(New ProgressReport() With {.Message = "Uploaded", .Style = ProgressBarStyle.Marquee})
    End Sub
End Class
