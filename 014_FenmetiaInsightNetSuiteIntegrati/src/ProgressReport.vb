''' <summary>
''' One progress update of an upload, reported through IProgress(Of ProgressReport) to the
''' controller, which copies it onto the progress view model. Blank texts leave the shown ones as
''' they are; Enabled keeps the view's Cancel button live (as long as the upload runs).
''' </summary>
Public Class ProgressReport

    Public Property Title As String
    Public Property Message As String
    Public Property Message2 As String
    Public Property Style As ProgressBarStyle = ProgressBarStyle.Blocks
    Public Property Value As Integer
    Public Property Total As Integer
    Public Property Enabled As Boolean = True

End Class
