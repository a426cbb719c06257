' Exposes license checking through a MarshalByRefObject service that forwards to a shared
' ILicenseChecker, which must be assigned before use. Check starts the checker lazily and rethrows
' stored errors, and Terminate forwards without ending sessions. Licensing counts distinct host
' processes registered as XDIF on a SQL Server through one cached connection, while the interfaces
' define the checker, credentials view and credentials cache contracts.
Imports Fenmetia.Insight.Configuration

Public Class LicenceService
  Inherits MarshalByRefObject
  Implements ILicenceService

  ''' <summary>
  ''' Check and Terminate use this directly, so it has to be set first.
  ''' </summary>
  Private Shared _LicenseChecker As ILicenseChecker

  Public Shared Property LicenseChecker() As ILicenseChecker
    Get
      Return _LicenseChecker
    End Get
    Set(ByVal value As ILicenseChecker)
      _LicenseChecker = value
    End Set
  End Property

  Public Sub Check(connectionNo As Integer) Implements ILicenceService.Check
    Dim c As Configuration.Connection = ConnectionManager.GetConnection(connectionNo)
    Dim ex As Exception
    ' Read before the started test, so for a checker already running a stored error, such as one
    ' from a tick, is thrown on every Check without being cleared.
    ex = LicenseChecker.GetLastError(c)

    ' IsStarted may block while another start is still in progress.
    If Not LicenseChecker.IsStarted(c) Then
      LicenseChecker.Start(c)
      ' The error of this start (or a stored one) is thrown once and then cleared, so the next
      ' Check starts the checker again.
      ex = LicenseChecker.GetLastError(c)
      LicenseChecker.ClearLastError(c)
    End If
    If ex IsNot Nothing Then
      Throw ex
    End If
  End Sub

  Public Sub Terminate() Implements ILicenceService.Terminate
    LicenseChecker.Terminate()
  End Sub

End Class

''' <summary>
''' These shared fields must be set before CurrentUserCount, since they build the connection string.
''' </summary>
Friend MustInherit Class Licensing
  Friend Shared Server As String
  Friend Shared UseWidowsAuthentication As Boolean
  Friend Shared UserName As String
  Friend Shared Password As String

  Private Shared _cn As System.Data.Common.DbConnection

  Private Shared Function GetServerConnection() As System.Data.Common.DbConnection
    ' One connection object is reused, and its string is rebuilt only while closed, so changed
    ' fields apply on the next call.
    If _cn Is Nothing Then
      _cn = New System.Data.SqlClient.SqlConnection
    End If

    If _cn.State = ConnectionState.Closed Then
      If UseWidowsAuthentication Then
        ' This connection also carries the XDIF name, so the count query includes the counting
        ' process itself.
        _cn.ConnectionString = "Data Source=" & Server & ";Integrated Security=SSPI;Application Name=XDIF"
      Else
        _cn.ConnectionString = "Data Source=" & Server & ";User Id=" & UserName & ";Password=" & Password & ";Application Name=XDIF"
      End If
      _cn.Open()
    End If

    Return _cn
  End Function

  Friend Shared Function CurrentUserCount() As Integer
    Dim cn As System.Data.Common.DbConnection = Nothing
    Try
      cn = GetServerConnection()
      Dim cmd As System.Data.Common.DbCommand = cn.CreateCommand()
      Dim sql As String
      sql = "select count(distinct hostprocess) from master.dbo.sysprocesses where program_name = 'XDIF' group by program_name "

      cmd.CommandText = sql
      ' With no matching rows the grouped query returns no result, and CInt(Nothing) yields 0.
      Return CInt(cmd.ExecuteScalar)
    Finally
      'free connection here
      If (cn IsNot Nothing) AndAlso (cn.State = ConnectionState.Open) Then
        ' Closing after each count means the next call reopens the connection and rebuilds its
        ' string.
        cn.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Together with MustInherit, the private constructor leaves only the shared members usable.
  ''' </summary>
  Private Sub New()
  End Sub

End Class

Public Interface ICredentialsView
  Inherits System.ComponentModel.ISynchronizeInvoke

  Sub PromptForCredentials(connectionNo As Integer)

  ReadOnly Property IsShowing As Boolean
  ReadOnly Property Credentials As Credentials

End Interface

Public Interface ILicenseChecker

  Sub Start(ByVal connection As Configuration.Connection)
  Function GetLastError(ByVal connection As Configuration.Connection) As Exception
  Sub ClearLastError(connection As Configuration.Connection)
  Function IsStarted(connection As Configuration.Connection) As Boolean
  Sub Terminate()

End Interface

Public Interface ICredentialsCache

  Function GetCredentials(connectionNo As Integer, prompt As Boolean) As Credentials
  Sub SetCredentials(connectionNo As Integer, credentials As Credentials)
  Sub SetConnectionFilePath(ByVal path As String)

End Interface
