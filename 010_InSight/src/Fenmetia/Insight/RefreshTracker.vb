' Tracks one workbook refresh through shared timestamps. A refresh counts as running while the
' start time is later than the end time. The start is stamped only when no refresh is running. The
' end is stamped only while one is running and Globals.DataEngine is not busy. Otherwise
' calculation monitoring is requested instead. The DataObject overloads record which object is
' refreshing, separately from the timestamps.
Namespace Fenmetia.Insight
Public Class RefreshTracker

  Private Shared _refreshObject As DataObject
  ''' <summary>
  ''' Both times start at Date.MinValue, so no refresh is running at first and the reported duration
  ''' is zero.
  ''' </summary>
  Private Shared _refreshStartTime As Date = Date.MinValue
  Private Shared _refreshEndTime As Date = Date.MinValue

  Public Shared Property CalculateEndTime As Date

  Public Shared ReadOnly Property RefreshStartTime As Date
    Get
      Return _refreshStartTime
    End Get
  End Property

  Public Shared ReadOnly Property RefreshEndTime As Date
    Get
      Return _refreshEndTime
    End Get
  End Property

  Public Shared ReadOnly Property RefreshObject As DataObject
    Get
      Return _refreshObject
    End Get
  End Property

  Public Shared ReadOnly Property IsWorkbookRefreshing As Boolean
    Get
      Return RefreshStartTime > RefreshEndTime
    End Get
  End Property

  Public Shared ReadOnly Property LastRefreshDuration As TimeSpan
    Get
      Return RefreshEndTime.Subtract(RefreshStartTime)
    End Get
  End Property

  Public Shared Sub BeginRefreshTracking()
    If IsWorkbookRefreshing = False Then
      _refreshStartTime = Now
      Trace.WriteLine("BeginRefreshTracking()", "System")
    End If
  End Sub

  Public Shared Sub BeginRefreshTracking(refreshObject As DataObject)
    _refreshObject = refreshObject
  End Sub

  Public Shared Sub EndRefreshTracking()
    If IsWorkbookRefreshing = False Then Return
    If Globals.DataEngine.IsBusy = False Then
      _refreshEndTime = Now
      Trace.WriteLine("EndRefreshTracking()", "System")
    Else
      Globals.DataEngine.MonitorCalculation()
    End If
  End Sub

  Public Shared Sub EndRefreshTracking(refreshObject As DataObject)
    ' Compared by reference, so ending a different object leaves the recorded one in place.
    If _refreshObject Is refreshObject Then
      _refreshObject = Nothing
    End If
  End Sub

  Public Shared Function GetStatistics() As IDictionary(Of String, Integer)
    Dim stats As New Dictionary(Of String, Integer)
    If Not IsWorkbookRefreshing Then
      ' Durations over ten minutes are reported in whole minutes rounded up, for example 10.5
      ' minutes gives 11. Shorter ones are reported in seconds, for example 90.2 seconds gives 91.
      If RefreshTracker.LastRefreshDuration.TotalMinutes > 10 Then
        stats.Add("Time taken for last refresh (minutes)", CInt(Math.Ceiling(RefreshTracker.LastRefreshDuration.TotalMinutes)))
      Else
        stats.Add("Time taken for last refresh (seconds)", CInt(Math.Ceiling(RefreshTracker.LastRefreshDuration.TotalSeconds)))
      End If
    End If
    Return stats
  End Function

End Class
End Namespace
