Option Strict On
Option Explicit On
Option Infer Off

Imports Fenmetia.Insight.Diagnostics
Imports System.Globalization

Namespace Fenmetia.Insight
Friend Class CountersDialog
''' <summary>
''' The constructor is private, so Instance is the only way to get the form.
''' </summary>
Private Sub New()

    'This call is required by the designer.
    InitializeComponent()
    
    'Add any initialization after the InitializeComponent() call.
    
End Sub

Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

    ' The timer is stopped during the update, so the interval set in UpdateStats counts from the
    ' end of this tick.
    Timer1.Stop()

    UpdateStats()

    Timer1.Start()

End Sub

' + #FC-13
' Return the single instance of the form. We define
' the form as a singleton because we don't need
' multiple instances of this form.
Friend Shared Function Instance() As CountersDialog
    If _me Is Nothing Then
        _me = New CountersDialog
    End If
    Return _me
End Function
Private Shared _me As CountersDialog
' + #FC-13

Private _statNo As Integer = 1

Private Sub Diagnostics_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
    ' Clearing the shared reference makes the next Instance call build a new form instead of
    ' returning the closed one.
    _me = Nothing
End Sub

Friend Sub UpdateStats()

    ' Get a new NumberFormatInfo object.
    Dim nfi As New NumberFormatInfo()

    ' Change NumberDecimalDigits property.
    nfi.NumberDecimalDigits = 0

    ' Each call refreshes one value. Cases 1 to 9 fill one box each, and the tenth call fills none
    ' but resets the counter, so a full cycle takes ten calls.
    Select Case _statNo

        Case 1
            ' "N" with zero decimals adds group separators and no fraction, so 1234567 shows as
            ' "1,234,567". A new NumberFormatInfo uses invariant settings.
            HitsTextBox.Text = CachePerformance.TotalCacheHits.ToString("N", nfi)

        Case 2
            MissesTextBox.Text = CachePerformance.TotalCacheMisses.ToString("N", nfi)

        Case 3
            EntriesTextBox.Text = CachePerformance.TotalCacheEntries.ToString("N", nfi)

        Case 4
            NodesTextBox.Text = CachePerformance.TotalCacheNodes.ToString("N", nfi)

        Case 5
            PrefetchCountTextBox.Text = FunctionPerformance.TotalPrefetchQueries.ToString("N", nfi)

        Case 6
            Dim secs As Double = FunctionPerformance.AveragePrefetchExecutionTime
            ' A zero average leaves the previous text, which starts as "0".
            If secs > 0 Then
                PrefetchTimeTextBox.Text = String.Format("{0:#,##0.000}", secs)
            End If

        Case 7
            ResultCountTextBox.Text = FunctionPerformance.TotalResultQueries.ToString("N", nfi)

        Case 8
            Dim secs As Double = FunctionPerformance.AverageResultExecutionTime
            If secs > 0 Then
                ResultTimeTextBox.Text = String.Format("{0:#,##0.000}", secs)
            End If

        Case 9
            Dim secs As Double = RefreshTracker.LastRefreshDuration.TotalSeconds
            If secs > 0 Then
                RefreshTimeTextBox.Text = String.Format("{0:#,##0.000}", secs)
            End If

        Case Else
            _statNo = 0

    End Select

    ' After the reset the next tick waits five seconds. Otherwise it waits 10 ms, so all nine
    ' values refresh within about 90 ms.
    If _statNo = 0 Then
        Timer1.Interval = 5000
    Else
        Timer1.Interval = 10
    End If

    _statNo += 1

End Sub

Private Sub Diagnostics_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    ' Position the dialog in the centre of the screen.
    Me.Left = ExcelWindow.CentreX() - CInt(Me.Width / 2)
    Me.Top = ExcelWindow.CentreY() - CInt(Me.Height / 2)

    ' Refresh the values whenever we load the dialog.
    UpdateStats()

End Sub

Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click

    Me.Close()

End Sub

Private Sub CountersDialog_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged

    Timer1.Enabled = Me.Visible

End Sub
End Class
End Namespace
