Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.ServiceModel
Imports Insight.DataBridge.RemoteClient
Imports System.Reflection

Public Class RemoteDataService
    Implements IRemoteDataService


#Region " Private Members "

    ''' <summary>
    ''' Shared by every service instance, so an id handed out by one call still works in later
    ''' calls. Entries stay until CloseConnection removes them, and each access takes a SyncLock on
    ''' the dictionary.
    ''' </summary>
    Private Shared _activeConnections As New Dictionary(Of Guid, IDbConnection)
    ''' <summary>
    ''' Maps each reader id to the fully loaded result table that ReadData pages over. Only
    ''' CloseReader removes entries.
    ''' </summary>
    Private Shared _activeReaders As New Dictionary(Of Guid, DataTable)

#End Region

#Region " Properties "

    Private Shared ReadOnly Property ActiveConnections As Dictionary(Of Guid, IDbConnection)
        Get
            Return _activeConnections
        End Get
    End Property


    Private Shared ReadOnly Property ActiveReaders As Dictionary(Of Guid, DataTable)
        Get
            Return _activeReaders
        End Get
    End Property

#End Region


#Region " Methods "


#Region " Interface Handlers "

    ''' <summary>
    ''' Non-empty settings override the client's assembly, type and connection string. The resulting
    ''' type is created by reflection and cast to IDbConnection, so it must implement that
    ''' interface.
    ''' </summary>
    Public Function OpenConnection(ByVal apiKey As String, ByVal providerAssemblyName As String, ByVal providerTypeName As String, ByVal connectionString As String) As Guid Implements IRemoteDataService.OpenConnection

        Dim conn As IDbConnection = DirectCast(Activator.CreateInstance(Assembly.LoadWithPartialName(ResolveProviderAssemblyName(apiKey, providerAssemblyName)).GetType(ResolveProviderTypeName(apiKey, providerTypeName))), IDbConnection)
        Try
            conn.ConnectionString = ResolveConnectionString(apiKey, connectionString)
            conn.Open()
        Catch
            conn.Dispose()
            Throw
        End Try

        Dim id As Guid = Guid.NewGuid

        SyncLock ActiveConnections
            ActiveConnections.Add(id, conn)
        End SyncLock

        Return id

    End Function


    Public Function OpenReader(
                                ByVal apiKey As String,
                                ByVal connectionId As Guid,
                                ByVal commandText As String,
                                ByVal parameters As IEnumerable(Of RemoteParameter)) As Guid Implements IRemoteDataService.OpenReader


        ' An unknown or already closed connection id makes the dictionary indexer throw
        ' KeyNotFoundException.
        Dim connection As IDbConnection
        SyncLock ActiveConnections
            connection = ActiveConnections(connectionId)
        End SyncLock
        Dim command As IDbCommand = connection.CreateCommand
        With CType(command, IDbCommand)
            .CommandText = commandText
            ' Only the name and value are copied, onto a parameter created by the provider's own
            ' command, so the command holds provider-typed parameters.
            For Each param As IDbDataParameter In parameters
                Dim xParam As IDbDataParameter = CType(command, IDbCommand).CreateParameter
                xParam.ParameterName = param.ParameterName
                xParam.Value = param.Value
                .Parameters.Add(xParam)
            Next
        End With
        Dim reader As New DataTable("Result")

        ' The command runs once here, filling the cached table with the arguments 0 and
        ' My.Settings.MaxRecords. Later ReadData calls page over this table and do not use the
        ' connection again.
        Using LoadDataAdapter As New LoadDataAdapter(command)
            LoadDataAdapter.Fill(reader, 0, My.Settings.MaxRecords)
        End Using

        Dim readerId = Guid.NewGuid
        SyncLock ActiveReaders
            ActiveReaders.Add(readerId, reader)
        End SyncLock
        Return readerId

    End Function


    Public Function ReadData(
                                ByVal apiKey As String,
                                ByVal readerId As Guid,
                                ByVal startRecord As Integer,
                                ByVal maxRecords As Integer) As DataTable Implements IRemoteDataService.ReadData

        Dim CachedTable As DataTable
        SyncLock ActiveReaders
            CachedTable = ActiveReaders(readerId)
        End SyncLock
        ' Clone copies the columns but no rows, so the page keeps the cached schema. Example: with
        ' 25 cached rows, startRecord 20 and maxRecords 10 give rows 20 to 24, five in all; a
        ' start past the end gives an empty table.
        Dim ResultTable = CachedTable.Clone
        For Each Row As DataRow In CachedTable.AsEnumerable.Skip(startRecord).Take(maxRecords)
            ResultTable.ImportRow(Row)
        Next
        Return ResultTable

    End Function


    Public Sub CloseReader(ByVal apiKey As String, ByVal readerId As Guid) Implements IRemoteDataService.CloseReader

        ' Removing an unknown id does nothing. Readers are not tied to connections, so this call
        ' never touches the database.
        SyncLock ActiveReaders
            ActiveReaders.Remove(readerId)
        End SyncLock

    End Sub


    Public Sub CloseConnection(ByVal apiKey As String, ByVal connectionId As Guid) Implements IRemoteDataService.CloseConnection
        Dim connection As IDbConnection
        ' An unknown id throws KeyNotFoundException here, before anything is closed or removed;
        ' Close then runs outside the lock.
        SyncLock ActiveConnections
            connection = ActiveConnections(connectionId)
        End SyncLock
        connection.Close()
        SyncLock ActiveConnections
            ActiveConnections.Remove(connectionId)
        End SyncLock
    End Sub

#End Region

#Region " Hookable Configuration Methods "


    ''' <summary>
    ''' A non-empty ProviderAssemblyName setting wins over whatever the client sent; the type-name
    ''' resolver below follows the same rule.
    ''' </summary>
    Private Function ResolveProviderAssemblyName(ByVal apiKey As String, ByVal providerAssemblyName As String) As String
        If Not String.IsNullOrEmpty(My.Settings.ProviderAssemblyName) Then
            providerAssemblyName = My.Settings.ProviderAssemblyName
        End If
        Return providerAssemblyName
    End Function


    Private Function ResolveProviderTypeName(ByVal apiKey As String, ByVal providerTypeName As String) As String
        If Not String.IsNullOrEmpty(My.Settings.ProviderTypeName) Then
            providerTypeName = My.Settings.ProviderTypeName
        End If
        Return providerTypeName
    End Function


    ''' <summary>
    ''' When both builder settings are empty, the base DbConnectionStringBuilder is used, which
    ''' accepts any keyword as given.
    ''' </summary>
    Private Function ResolveConnectionStringBuilderAssemblyName() As String
        If String.IsNullOrEmpty(My.Settings.ConnectionStringBuilderAssemblyName) Then
            Return "System.Data"
        Else
            Return My.Settings.ConnectionStringBuilderAssemblyName
        End If
    End Function

    Private Function ResolveConnectionStringBuilderTypeName() As String
        If String.IsNullOrEmpty(My.Settings.ConnectionStringBuilderTypeName) Then
            Return "System.Data.Common.DbConnectionStringBuilder"
        Else
            Return My.Settings.ConnectionStringBuilderTypeName
        End If
    End Function

    ''' <summary>
    ''' inputBuilder holds the client's string and outputBuilder the configured one, as called
    ''' below. Each customproperties value is split on "=" and only the first two parts are
    ''' compared. Example: client "abc=xyz"; a configured "abc={abc}" takes the client value, a
    ''' configured "abc=qqq" throws, and a configured "def=1" leaves both untouched.
    ''' </summary>
    Private Sub ResolveCustomProperties(ByVal inputBuilder As Data.Common.DbConnectionStringBuilder, ByVal outputBuilder As Data.Common.DbConnectionStringBuilder)
        ' process custom connection string attribute; a value without "=" has an empty value part
        Dim RuntimeParamArray() As String = (Convert.ToString(outputBuilder("customproperties")) & "=").Split("="c)
        Dim ConfiguredParamArray() As String = (Convert.ToString(inputBuilder("customproperties")) & "=").Split("="c)
        If RuntimeParamArray(0).Equals(ConfiguredParamArray(0)) Then
            ' found "customproperties" in both the output and input connection strings
            If RuntimeParamArray(1).Equals("{" & RuntimeParamArray(0) & "}") Then
                ' replacement token found in the output connection string so
                ' replace it with the value from the input connection string
                outputBuilder("customproperties") = inputBuilder("customproperties")
            ElseIf Not ConfiguredParamArray(1).Equals(RuntimeParamArray(1)) Then
                ' output and input connection strings don't match - raise exception
                Throw New ApplicationException(String.Format("Supplied {0} does not match expected {0}", ConfiguredParamArray(0)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no ConnectionString setting, the client's string is returned unchanged. Otherwise the
    ''' configured string acts as the template, and only its keywords appear in the result, so
    ''' client keywords it lacks are dropped.
    ''' </summary>
    Private Function ResolveConnectionString(
                    ByVal apiKey As String,
                    ByVal connectionString As String) As String
        If Not String.IsNullOrEmpty(My.Settings.ConnectionString) Then
            ' populate a ConnectionStringBuilder of the type used for by the provider
            Dim connectionStringBuilderAsemblyName = ResolveConnectionStringBuilderAssemblyName()
            Dim connectionStringBuilderTypeName = ResolveConnectionStringBuilderTypeName()

            Dim objType As Type = Assembly.LoadWithPartialName(connectionStringBuilderAsemblyName).GetType(connectionStringBuilderTypeName)
            Dim RuntimeBuilder As System.Data.Common.DbConnectionStringBuilder = DirectCast(Activator.CreateInstance(objType), System.Data.Common.DbConnectionStringBuilder)
            RuntimeBuilder.ConnectionString = connectionString
            Dim ConfiguredBuilder As System.Data.Common.DbConnectionStringBuilder = DirectCast(Activator.CreateInstance(objType), System.Data.Common.DbConnectionStringBuilder)
            ConfiguredBuilder.ConnectionString = My.Settings.ConnectionString

            ' look for token substitutions
            For Each key As String In (From keyword As String In ConfiguredBuilder.Keys Select keyword).ToList
                ' Example: configured "Server=db1;Database={database}" with client
                ' "Server=db1;Database=Sales" keeps db1 and fills in Sales. A client Server of db2
                ' throws, while an empty or absent client Server keeps db1.
                If ConfiguredBuilder(key).ToString.Equals("{" & key & "}", StringComparison.OrdinalIgnoreCase) Then
                    ' we found a replacement token so set the value from the provided connection string
                    ConfiguredBuilder(key) = RuntimeBuilder(key)
                ElseIf key.Equals("customproperties", StringComparison.OrdinalIgnoreCase) AndAlso RuntimeBuilder.ContainsKey(key) Then
                    ' process custom connection string attribute
                    ResolveCustomProperties(RuntimeBuilder, ConfiguredBuilder)
                ElseIf RuntimeBuilder.ContainsKey(key) AndAlso Not ConfiguredBuilder(key).Equals(RuntimeBuilder(key)) AndAlso Not String.IsNullOrEmpty(Convert.ToString(RuntimeBuilder(key))) Then
                    ' the value in the runtime connection string does not match the value in the configured connection string
                    ' so raise an exception
                    Throw New ApplicationException(String.Format("Supplied {0} does not match expected {0}", key))
                End If
            Next

            ' The result is rebuilt from ConfiguredBuilder, so the client's string contributes
            ' only through tokens and customproperties.
            connectionString = ConfiguredBuilder.ToString
        End If
        Return connectionString
    End Function

#End Region

#End Region

End Class
