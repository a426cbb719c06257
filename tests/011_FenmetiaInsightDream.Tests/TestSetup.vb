Imports System.IO

''' <summary>
''' What activation sets up before the Dream jobs run: the Excel provider over the in-process Excel,
''' the application information, and a configuration on disk (providers file, .con file with one
''' connection to the accounting tables of the local PostgreSQL database, db/dream.sql) loaded
''' through the configuration managers. The Excel part and the answering of dialogs are 007's tests'
''' (tests/007_FenmetiaInsightCharts.Tests/TestSetup.vb, compiled in here).
''' </summary>
Partial Friend Module TestSetup

    Private Const ProvidersXml As String = "<RootInfo><DataProviders>" &
        "<DataProvider Name=""PostgreSQL"" Description=""PostgreSQL"" Type=""Npgsql.NpgsqlConnection"" Assembly=""Npgsql"" " &
        "ConnectionString=""Host=@Server;Database=@Database;Username=@UserName;Password=@Password"" ParameterPrefix=""@"">" &
        "<Parameters><Parameter Name=""TableOwner"" /><Parameter Name=""CompanyCode"" /></Parameters></DataProvider>" &
        "</DataProviders></RootInfo>"

    Private Const ConnectionsXml As String = "<RootInfo><Connections>" &
        "<Connection ConnectionNo=""1"" DataProviderName=""PostgreSQL"" Description=""Accounts"" Server=""127.0.0.1"" Database=""insight"" MaxRecords=""1000"">" &
        "<Parameters><Parameter Name=""TableOwner"" DefaultValue=""dream"" /><Parameter Name=""CompanyCode"" DefaultValue=""01"" /></Parameters></Connection>" &
        "</Connections></RootInfo>"

    Private _loaded As Boolean

    ''' <summary>Writes and loads the configuration once, and signs the connection in.</summary>
    Public Sub LoadConfiguration()
        If _loaded Then Return
        Dim folder = Path.Combine(Path.GetTempPath(), "DreamTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "Providers.xml"), ProvidersXml)
        File.WriteAllText(Path.Combine(folder, "Insight.con"), ConnectionsXml)
        RegistryManager.SetValue("ProviderFile", Path.Combine(folder, "Providers.xml"))
        RegistryManager.SetValue("ConfigurationFile", Path.Combine(folder, "Insight.con"))
        RegistryManager.SetValue("ConfigPath", folder)
        RegistryManager.SetValue("InstallPath", folder)
        RegistryManager.SetValue("MenuFile", Nothing)
        RegistryManager.SetValue("FeatureFile", Nothing)
        ConfigurationManager.Reset()
        ConnectionManager.LoadFromConfigurationManager()
        ConnectionManager.SetCredentials(ConnectionManager.GetConnection(1), "insight", Encryption.EncryptString("insight"), True)
        _loaded = True
    End Sub

    ''' <summary>Runs SQL on the test connection; a query gives its rows.</summary>
    Public Function Sql(text As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using connection = ConnectionManager.GetConnection(1).GetDBConnection()
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = text
                Using reader = command.ExecuteReader()
                    Do
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            rows.Add(row)
                        End While
                    Loop While reader.NextResult()
                End Using
            End Using
        End Using
        Return rows
    End Function

End Module
