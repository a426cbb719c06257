' Loads a license manager type by reflection for each connection, begins its session on a
' background task, then polls its user count on a one-shot timer that re-arms itself after every
' tick. All state is shared: timers keyed by manager, lists of connection numbers that are
' starting or started, and the last exception per connection number. Start puts a connection in
' the starting list, and the session task moves it to started and arms the first tick, while
' IsStarted waits on that move. Errors are stored rather than thrown, read back through
' GetLastError, and also raised as LicenseCheckError from ticks, while Terminate clears every
' collection.
Imports System.Threading.Tasks
Imports Fenmetia.Insight.Configuration

Public Class LicenseChecker
  Implements ILicenseChecker

  Public Shared Event LicenseCheckError As LicenseCheckErrorEventHandler
  Private Shared ReadOnly _errorStartingCheckerText As String = ResourceHelper.GetString("Messages\Licensing", "Error_Starting_Licensing_Checker")
  ''' <summary>
  ''' Timer_Tick re-arms only managers still present here, so clearing this map stops further
  ''' rescheduling after the tick in progress.
  ''' </summary>
  Private Shared ReadOnly _licenseTimers As New Dictionary(Of ILicenseManager, System.Threading.Timer)
  Private Shared ReadOnly _lockEvent As New System.Threading.AutoResetEvent(True)
  ''' <summary>
  ''' A connection number moves from starting to started when the session task finishes, whether or
  ''' not BeginSession succeeded.
  ''' </summary>
  Private Shared ReadOnly _startingLicenseCheckers As New List(Of Integer)
  Private Shared ReadOnly _startedLicenseCheckers As New List(Of Integer)
  ''' <summary>
  ''' Written by Start, the session task and Timer_Tick, and read or cleared through GetLastError
  ''' and ClearLastError.
  ''' </summary>
  Private Shared ReadOnly _lastErrorDictionary As New Dictionary(Of Integer, Exception)

  Private Shared Sub OnLicenseCheckError(ByVal e As LicenseErrorEventArgs)
    RaiseEvent LicenseCheckError(e)
  End Sub

  Public Sub Start(ByVal connection As Insight.Configuration.Connection) Implements ILicenseChecker.Start
    ' Added before any validation so IsStarted waits, and every failure path below removes it
    ' again.
    _startingLicenseCheckers.Add(connection.ConnectionNo)
    Try
      If String.IsNullOrEmpty(connection.DataProvider.LicenseManagerAssembly) Then
        Throw New Insight.Configuration.InsightException(_errorStartingCheckerText & " - " & ResourceHelper.GetString("Messages\Licensing", "No_License_Manager_Assembly_Specified"))
      End If

      If String.IsNullOrEmpty(connection.DataProvider.LicenseManagerType) Then
        Throw New Insight.Configuration.InsightException(_errorStartingCheckerText & " - " & ResourceHelper.GetString("Messages\Licensing", "No_License_Manager_Type_Specified"))
      End If

      'try and lazy load the assembly
      Dim assy As Reflection.Assembly = Reflection.Assembly.LoadWithPartialName(connection.DataProvider.LicenseManagerAssembly)
      ' LoadWithPartialName returns Nothing rather than throwing when the assembly is not found.
      If assy Is Nothing Then
        Throw New Insight.Configuration.InsightException(_errorStartingCheckerText & " - " & String.Format(ResourceHelper.GetString("Messages\Licensing", "Cannot_Find_Assembly"), connection.DataProvider.LicenseManagerAssembly))
      End If

      Dim managerType As Type = assy.GetType(connection.DataProvider.LicenseManagerType)
      If managerType Is Nothing Then
        Throw New Insight.Configuration.InsightException(_errorStartingCheckerText & " - " & String.Format(ResourceHelper.GetString("Messages\Licensing", "Cannot_Create_Type"), connection.DataProvider.LicenseManagerType))
      End If

      HelperFunctions.ReloadConnectionFileIfRequired()

      Dim licManager As ILicenseManager = Activator.CreateInstance(managerType)

      ' Infinite due time and period keep the timer idle until the session task arms it.
      Dim t As New System.Threading.Timer(AddressOf Timer_Tick, licManager, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
      _licenseTimers.Add(licManager, t)

      ' The session begins asynchronously, so Start returns before BeginSession completes, and
      ' callers use IsStarted to wait for it.
      Task.Factory.StartNew(Sub()
                              ' Holding the manager's lock keeps Timer_Tick, which locks the same
                              ' object, out until the session attempt ends.
                              SyncLock licManager
                                Try
                                  Dim session As New LicenseSessionInfo(connection, String.Format("{0}.{1}.{2}.{3}", ApplicationVersion.Major, ApplicationVersion.Minor, ApplicationVersion.Build, ApplicationVersion.Revision))
                                  licManager.BeginSession(session)
                                Catch ex As Exception
                                  _lastErrorDictionary(connection.ConnectionNo) = ex
                                Finally
                                  ' Single first tick after 10 ms, and the connection counts as
                                  ' started even when BeginSession threw, with that error kept in
                                  ' the dictionary.
                                  t.Change(10, System.Threading.Timeout.Infinite)
                                  _startingLicenseCheckers.Remove(connection.ConnectionNo)
                                  _startedLicenseCheckers.Add(connection.ConnectionNo)
                                End Try
                              End SyncLock
                            End Sub)
    Catch ex As Exception
      ' Validation, loading or creation failures are stored instead of thrown, and the connection
      ' never reaches the started list, so IsStarted returns False.
      _lastErrorDictionary(connection.ConnectionNo) = ex
      _startingLicenseCheckers.Remove(connection.ConnectionNo)
    End Try
  End Sub

  Public Sub Terminate() Implements ILicenseChecker.Terminate
    Terminate(False)
  End Sub

  ''' <summary>
  ''' With endSession set, EndSession is called on each manager, and a failure is swallowed so the
  ''' remaining managers still end.
  ''' </summary>
  Public Sub Terminate(ByVal endSession As Boolean)
    SyncLock _licenseTimers
      If endSession Then
        For Each lm As ILicenseManager In _licenseTimers.Keys
          Try
            lm.EndSession()
          Catch ex As Exception
          End Try
        Next
      End If
      _licenseTimers.Clear()
      _lastErrorDictionary.Clear()
      _startedLicenseCheckers.Clear()
      _startingLicenseCheckers.Clear()
      ' Makes the next Start reload the connection file through ReloadConnectionFileIfRequired.
      HelperFunctions.ReloadRequired = True
    End SyncLock
  End Sub

  Private Shared Sub Timer_Tick(ByVal state As Object)
    Try
      Dim licManager As ILicenseManager = TryCast(state, ILicenseManager)
      If licManager IsNot Nothing Then
        SyncLock licManager
          If licManager IsNot Nothing Then
            Try
              ' Compares against the first license info only, and any exception here, including
              ' the limit one, goes to the handler below.
              If licManager.GetUserCount() > Insight.Configuration.ConfigurationManager.Instance.LicenseInfos(0).MaxUserCount Then
                Throw New InsightException(ResourceHelper.GetString("Messages\Licensing", "Max_Licenses_Exceeded"))
              End If
            Catch ex As Exception
              Dim l As New Configuration.InsightException(ResourceHelper.GetString("Messages\Licensing", "License_Service_encountered_Error"), ex)
              ' Walks connections in order, storing the new wrapper for each one without an error,
              ' until it meets one that already has an error, which is then wrapped and reported
              ' instead.
              For Each conn As Configuration.Connection In Insight.Configuration.ConnectionManager.Connections
                If _lastErrorDictionary.ContainsKey(conn.ConnectionNo) Then
                  l = New Configuration.InsightException(ResourceHelper.GetString("Messages\Licensing", "License_Service_encountered_Error"), _lastErrorDictionary(conn.ConnectionNo))
                  Exit For
                Else
                  _lastErrorDictionary(conn.ConnectionNo) = l
                End If
              Next
              OnLicenseCheckError(New LicenseErrorEventArgs(l))
            Finally
              If _licenseTimers.ContainsKey(licManager) Then
                ' One-shot rescheduling, with the setting taken as seconds, e.g. 60 gives 60000
                ' ms.
                _licenseTimers(licManager).Change(Configuration.AppSettingshelpers.LicenseTickInterval * 1000, System.Threading.Timeout.Infinite)
              End If
            End Try
          End If
        End SyncLock
      End If
    Catch ex As Exception
      ' Unexpected failures are shown on the UI thread of the first open form.
      My.Application.OpenForms(0).Invoke(Sub()
                                           MessageBox.Show(ex.ToString(), My.Settings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                         End Sub)
    End Try
  End Sub

  Public Function GetLastError(ByVal connection As Configuration.Connection) As Exception Implements ILicenseChecker.GetLastError
    If _lastErrorDictionary.ContainsKey(connection.ConnectionNo) Then
      Return _lastErrorDictionary(connection.ConnectionNo)
    End If
    Return Nothing
  End Function

  Public Function IsStarted(connection As Configuration.Connection) As Boolean Implements ILicenseChecker.IsStarted
    Dim i As Integer = 0
    ' Polls every millisecond while the connection is still starting, bounded at 30001 iterations
    ' rather than measured time.
    Do
      If Not _startingLicenseCheckers.Contains(connection.ConnectionNo) Then
        Exit Do
      End If
      Threading.Thread.Sleep(1)
      i += 1
    Loop While i <= 30000 'waiting for 30 seconds so thats ok
    ' True only once the session task has run, since a Start that failed early never adds the
    ' number.
    Return _startedLicenseCheckers.Contains(connection.ConnectionNo)
  End Function

  Public Sub ClearLastError(connection As Configuration.Connection) Implements ILicenseChecker.ClearLastError
    If _lastErrorDictionary.ContainsKey(connection.ConnectionNo) Then
      _lastErrorDictionary.Remove(connection.ConnectionNo)
    End If
  End Sub

  Public Delegate Sub LicenseCheckErrorEventHandler(ByVal e As LicenseErrorEventArgs)
End Class

''' <summary>
''' Carries the exception reported through LicenseCheckError.
''' </summary>
Public Class LicenseErrorEventArgs
  Inherits EventArgs

  Private _ex As Exception

  Public ReadOnly Property Exception() As Exception
    Get
      Return _ex
    End Get
  End Property

  Friend Sub New(ByVal ex As Exception)
    _ex = ex
  End Sub

End Class
