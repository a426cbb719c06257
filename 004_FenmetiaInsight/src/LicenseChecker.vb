' Runs a periodic license check for each connection, using a license manager type that the
' connection's data provider names and that is loaded by reflection. Start validates those names,
' creates the manager with a disarmed timer, and begins the session on a background task.
' Timer_Tick compares the manager's user count with the first license entry's limit and then
' rearms the timer. All state is shared across instances and keyed by connection number or
' manager, and Terminate clears it and marks the connection file for reload.
Imports Fenmetia.Insight.Configuration
Imports System.Threading
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms

Public Class LicenseChecker
    Implements ILicenseChecker

    ''' <summary>
    ''' Keys are manager instances, and each timer gets its manager as state. Timer_Tick rearms a
    ''' timer only while its manager is still a key, so clearing this map stops further
    ''' rescheduling.
    ''' </summary>
    Private Shared ReadOnly _licenseTimers As New Dictionary(Of ILicenseManager, Threading.Timer)
    Private Shared ReadOnly _lockEvent As New AutoResetEvent(True)

    Private Shared ReadOnly _errorStartingCheckerText As String = ResourceHelper.GetString("Messages\Licensing", "Error_Starting_License_Checker")
    ''' <summary>
    ''' Connection numbers move from the starting list to the started list when the background
    ''' session task finishes, whether or not BeginSession succeeded.
    ''' </summary>
    Private Shared ReadOnly _startingLicenseCheckers As New List(Of Integer)
    Private Shared ReadOnly _startedLicenseCheckers As New List(Of Integer)
    Private Shared ReadOnly _lastErrorDictionary As New Dictionary(Of Integer, Exception)

    ''' <summary>
    ''' Start raises this on failure, and Timer_Tick raises it on a thread-pool thread, so handlers
    ''' that touch UI need to marshal to the UI thread.
    ''' </summary>
    Public Shared Event LicenseCheckError(e As LicenseErrorEventArgs)

    Private Shared Sub OnLicenseCheckError(e As LicenseErrorEventArgs)
        RaiseEvent LicenseCheckError(e)
    End Sub

    Public Sub Start(ByVal connection As Connection) Implements ILicenseChecker.Start

        ' This local copy is the one the task lambda captures.
        Dim conn = connection   'Avoid problems with using in a closure below

        ' The number is added before validation so that IsStarted waits on it. It is removed in
        ' the task's Finally or in the outer Catch.
        _startingLicenseCheckers.Add(conn.ConnectionNo)

        Try

            If String.IsNullOrEmpty(conn.DataProvider.LicenseManagerAssembly) Then
                Throw New InsightException(_errorStartingCheckerText & " - " & ResourceHelper.GetString("Messages\Licensing", "No_License_Manager_Assembly_Specified"))
            End If
            If String.IsNullOrEmpty(conn.DataProvider.LicenseManagerType) Then
                Throw New InsightException(_errorStartingCheckerText & " - " & ResourceHelper.GetString("Messages\Licensing", "No_License_Manager_Type_Specified"))
            End If
            ' The assembly is resolved by partial name, and Nothing is returned when it is not
            ' found, which the next check handles.
            Dim nextAssembly As Assembly = Assembly.LoadWithPartialName(conn.DataProvider.LicenseManagerAssembly)
            If nextAssembly Is Nothing Then
                Throw New InsightException(_errorStartingCheckerText & " - " & String.Format(ResourceHelper.GetString("Messages\Licensing", "Cannot_Find_Assembly"), conn.DataProvider.LicenseManagerAssembly))
            End If
            Dim nextType = nextAssembly.GetType(conn.DataProvider.LicenseManagerType)
            If nextType Is Nothing Then
                Throw New InsightException(_errorStartingCheckerText & " - " & String.Format(ResourceHelper.GetString("Messages\Licensing", "Cannot_Create_Type"), conn.DataProvider.LicenseManagerType))
            End If
            ' The reload happens before the manager exists, so after a Terminate the license infos
            ' that Timer_Tick reads are filled again.
            HelperFunctions.ReloadConnectionFileIfRequired()

            ' If the type does not implement ILicenseManager, DirectCast throws, and the outer
            ' Catch records the error.
            Dim nextChecker As ILicenseManager = DirectCast(Activator.CreateInstance(nextType), ILicenseManager)
            ' Infinite due time and period keep the timer idle until BeginSession has run.
            Dim nextCheckerTimer = New Threading.Timer(AddressOf Timer_Tick, nextChecker, Timeout.Infinite, Timeout.Infinite)
            _licenseTimers.Add(nextChecker, nextCheckerTimer)

            ' Start returns without waiting, and callers use IsStarted to wait for the session to
            ' begin.
            Task.Factory.StartNew(Sub()

                                      ' Timer_Tick locks the same manager, so a tick cannot run
                                      ' while BeginSession is in progress.
                                      SyncLock nextChecker

                                          Try
                                              Dim sessionInfo = New LicenseSessionInfo(conn, Globals.ApplicationInformation.Version.ToString)
                                              nextChecker.BeginSession(sessionInfo)

                                          Catch ex As Exception
                                              _lastErrorDictionary(conn.ConnectionNo) = ex
                                          Finally
                                              ' The first tick is armed for 10 ms even when
                                              ' BeginSession failed. In that case the stored error
                                              ' stays available to GetLastError.
                                              nextCheckerTimer.Change(10, Timeout.Infinite)
                                              _startingLicenseCheckers.Remove(conn.ConnectionNo)
                                              _startedLicenseCheckers.Add(conn.ConnectionNo)
                                          End Try

                                      End SyncLock
                                  End Sub)

        Catch ex As Exception
            _lastErrorDictionary(conn.ConnectionNo) = ex
            _startingLicenseCheckers.Remove(conn.ConnectionNo)
            ' The event fires only when no manager has been registered yet. Otherwise the error is
            ' left for GetLastError.
            If Not _licenseTimers.Any Then
                OnLicenseCheckError(New LicenseErrorEventArgs(ex))
            End If
        End Try

    End Sub

    Public Sub Terminate() Implements ILicenseChecker.Terminate
        ' The interface call passes False, so sessions are not ended.
        Terminate(False)
    End Sub


    Public Sub Terminate(ByVal endSession As Boolean)

        SyncLock _licenseTimers

            If endSession Then
                ' EndSession failures are ignored so that every manager gets the call.
                For Each kvp In _licenseTimers.Keys
                    Try
                        kvp.EndSession()
                    Catch ex As Exception

                    End Try
                Next
            End If

            _licenseTimers.Clear()
            _lastErrorDictionary.Clear()
            _startedLicenseCheckers.Clear()
            _startingLicenseCheckers.Clear()

            ' The next Start reloads the connection file.
            HelperFunctions.ReloadRequired = True

        End SyncLock

    End Sub

    Private Shared Sub Timer_Tick(ByVal state As Object)

        Try

            Dim licenseManager = TryCast(state, ILicenseManager)
            If licenseManager IsNot Nothing Then

                SyncLock licenseManager

                    If licenseManager IsNot Nothing Then

                        Try
                            'Anything throws an exception, show an error
                            If licenseManager.GetUserCount > ConfigurationManager.Instance.LicenseInfos(0).MaxUserCount Then
                                Throw New InsightException(ResourceHelper.GetString("Messages\Licensing", "Max_Licenses_Exceeded"))
                            End If
                        Catch ex As Exception
                            Dim ex2 As New InsightException(ResourceHelper.GetString("Messages\Licensing", "License_Service_encountered_Error"), ex)
                            ' If a connection already has a stored error, the reported exception
                            ' wraps that earlier error and the loop stops. Connections visited
                            ' before it get the new wrapper stored. For example, with connections
                            ' 1 and 2 where only 2 has an error, connection 1 stores ex2, and the
                            ' event then carries 2's error.
                            For Each connection In ConnectionManager.Connections
                                If _lastErrorDictionary.ContainsKey(connection.ConnectionNo) Then
                                    ex2 = New InsightException(ResourceHelper.GetString("Messages\Licensing", "License_Service_encountered_Error"), _lastErrorDictionary(connection.ConnectionNo))
                                    Exit For
                                Else
                                    _lastErrorDictionary(connection.ConnectionNo) = ex2
                                End If
                            Next
                            OnLicenseCheckError(New LicenseErrorEventArgs(ex2))
                        Finally

                            'Make sure to change the timer
                            If _licenseTimers.ContainsKey(licenseManager) Then
                                ' The timer is rearmed as a one-shot for LicenseTickInterval
                                ' seconds, so an interval of 60 gives 60000 ms. Because it only
                                ' fires once per arming, ticks never overlap.
                                _licenseTimers(licenseManager).Change(AppSettingshelpers.LicenseTickInterval * 1000, Timeout.Infinite)
                            End If

                        End Try
                    End If
                End SyncLock
            End If

        Catch ex As Exception
            ' Any failure outside the inner handling is shown in a message box on the timer
            ' thread.
            Dim message As String = String.Format(AppSettingshelpers.ProductName, AppSettingshelpers.ProductName)
            MessageBox.Show(ex.ToString(), message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' This returns Nothing when no error has been recorded for the connection.
    ''' </summary>
    Public Function GetLastError(ByVal connection As Connection) As Exception Implements ILicenseChecker.GetLastError
        If _lastErrorDictionary.ContainsKey(connection.ConnectionNo) Then
            Return _lastErrorDictionary(connection.ConnectionNo)
        End If
        Return Nothing
    End Function

    Public Function IsStarted(connection As Connection) As Boolean Implements ILicenseChecker.IsStarted
        'Wait for up to 30 seconds for the connection to start.  After that we will just return whether it is in the appropriate list.
        For ii = 0 To 30000
            If _startingLicenseCheckers.Contains(connection.ConnectionNo) = False Then
                Exit For
            End If
            Thread.Sleep(1)
        Next
        ' This is True only after the background task has finished. A connection that failed
        ' validation is in neither list and gives False.
        Return _startedLicenseCheckers.Contains(connection.ConnectionNo)
    End Function

    Public Sub ClearLastError(ByVal connection As Connection) Implements ILicenseChecker.ClearLastError
        If _lastErrorDictionary.ContainsKey(connection.ConnectionNo) Then
            _lastErrorDictionary.Remove(connection.ConnectionNo)
        End If
    End Sub

End Class
