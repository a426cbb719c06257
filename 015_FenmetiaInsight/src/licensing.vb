' Counts the distinct client host processes connected to a SQL Server under the application name
' "XDIF", for the user-limit check. GetServerConnection lazily creates one shared SqlConnection
' and, whenever it is closed, rebuilds its connection string from the shared Server,
' authentication and credential fields before opening it. CurrentUserCount runs the query and then
' closes the connection, so each call reconnects with the current settings.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Net.NetworkInformation
Imports Fenmetia.XDIF.Registration

#Disable warning BC42025 ' Access of shared member, constant member, enum member or nested type through an instance

Namespace Fenmetia.Insight

  Friend MustInherit Class Licensing

    Friend Shared Server As String
    Friend Shared UseWidowsAuthentication As Boolean
    Friend Shared UserName As String
    Friend Shared Password As String

#Disable Warning IDE0044 ' Add readonly modifier
    Private Shared _cn As DbConnection
#Enable Warning IDE0044 ' Add readonly modifier

    Private Sub New()


    End Sub


    Private Shared Function GetServerConnection() As DbConnection

      If _cn Is Nothing Then
        _cn = New SqlConnection
      End If

      If (_cn.State = ConnectionState.Closed) Then

        Dim builder As New SqlConnectionStringBuilder()
        ' Unset settings become empty strings instead of Nothing.
        builder.DataSource = If(Server, String.Empty)

        If UseWidowsAuthentication Then
          builder.IntegratedSecurity = True
        Else
          builder.UserID = If(UserName, String.Empty)
          builder.Password = If(Password, String.Empty)
        End If

        ' The count query filters sysprocesses on this name, so the two strings must stay
        ' identical; the counting connection itself is included in the result.
        builder.ApplicationName = "XDIF"
        _cn.ConnectionString = builder.ConnectionString

        _cn.Open()
      End If

      Return _cn

    End Function

    Friend Shared Function CurrentUserCount() As Integer
      Dim cmd As DbCommand
      Dim result As Integer
      Dim sql As String

      Dim activeConnection As DbConnection = Nothing
      Try
        activeConnection = GetServerConnection()

        cmd = activeConnection.CreateCommand
        ' Grouping by program_name yields no row when nothing matches; ExecuteScalar then returns
        ' Nothing, which CInt turns into 0.
        sql = "select count(distinct hostprocess) from master.dbo.sysprocesses where program_name = 'XDIF' group by program_name "
        cmd.CommandText = sql
        result = CInt(cmd.ExecuteScalar)
      Finally
        ' Closing happens even when the query fails; the shared object is kept, so the next call
        ' goes through the Closed branch and reopens it.
        If activeConnection IsNot Nothing AndAlso activeConnection.State = ConnectionState.Open Then
          activeConnection.Close()
        End If
      End Try


      Return result

    End Function

  End Class

End Namespace
