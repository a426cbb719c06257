Imports System.IO

''' <summary>
''' What activation sets up before the add-in's jobs run: the Excel provider over the in-process
''' Excel, and a configuration on disk (providers file, .con file with one connection to the local
''' PostgreSQL database, list files) loaded through the configuration managers.
''' </summary>
Friend Module TestSetup

    Private Const ProvidersXml As String = "<RootInfo><DataProviders>" &
        "<DataProvider Name=""PostgreSQL"" Description=""PostgreSQL"" Type=""Npgsql.NpgsqlConnection"" Assembly=""Npgsql"" " &
        "ConnectionString=""Host=@Server;Database=@Database;Username=@UserName;Password=@Password"" ParameterPrefix=""@"" />" &
        "</DataProviders></RootInfo>"

    ''' <summary>
    ''' Connection 1 points at the insight database on the local host and returns at most 1000
    ''' records.
    ''' </summary>
    Private Const ConnectionsXml As String = "<RootInfo><Connections>" &
        "<Connection ConnectionNo=""1"" DataProviderName=""PostgreSQL"" Description=""Sample"" Server=""127.0.0.1"" Database=""insight"" MaxRecords=""1000"" />" &
        "</Connections></RootInfo>"

    ''' <summary>
    ''' Customers filters by Region (default North). Slow waits 1.5 seconds in pg_sleep and returns
    ''' its Tag, which gives a query that takes time.
    ''' </summary>
    Private Const ListsXml As String = "<RootInfo><Lists>" &
        "<List Name=""Customers"" DisplayName=""Customers"" ConnectionNo=""1"">" &
        "<Query><QueryText>SELECT name, balance FROM customers WHERE region = @Region ORDER BY name</QueryText></Query>" &
        "<Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters></List>" &
        "<List Name=""Slow"" DisplayName=""Slow"" ConnectionNo=""1"">" &
        "<Query><QueryText>SELECT CAST(@Tag AS varchar) AS tag FROM pg_sleep(1.5)</QueryText></Query>" &
        "<Parameters><Parameter Name=""Tag"" DefaultValue=""0"" /></Parameters></List>" &
        "</Lists></RootInfo>"

    ''' <summary>
    ''' REGIONBALANCE sums the balance of a region. Its one drill-down runs the same filter to list
    ''' the rows behind that sum, with its columns generated from the result.
    ''' </summary>
    Private Const FunctionsXml As String = "<RootInfo><Functions>" &
        "<Function Name=""REGIONBALANCE"" ConnectionNo=""1"">" &
        "<Query><QueryText>SELECT SUM(balance) FROM customers WHERE region = @Region</QueryText></Query>" &
        "<Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>" &
        "<DrillDowns><DrillDown Name=""RegionCustomers"" Caption=""Customers"" ConnectionNo=""1"" AutoGenerateColumns=""true"">" &
        "<DrillDownQuery><QueryText>SELECT name, balance FROM customers WHERE region = @Region ORDER BY name</QueryText></DrillDownQuery>" &
        "<Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>" &
        "</DrillDown></DrillDowns></Function>" &
        "</Functions></RootInfo>"

    ''' <summary>
    ''' Created once and shared by every test in the process.
    ''' </summary>
    Private _application As IApplication
    Private _loaded As Boolean

    ''' <summary>The Excel the add-in runs in.</summary>
    Public ReadOnly Property Application As IApplication
        Get
            If _application Is Nothing Then
                ' CreateObject starts Excel through COM, and the provider wraps it. The
                ' application information is set once, with the provider.
                _application = New ExcelDnaCOMProvider.Application(CreateObject("Excel.Application"), True)
                Globals.ApplicationInformation = New ApplicationInfo(New Version(1, 0, 9000, 0), "64-bit", Nothing, String.Empty, _application)
            End If
            ' Set on every read, not only on creation, so ExcelProviders always point at this
            ' provider whichever test reads it first.
            ExcelProviders.Application = _application
            ExcelProviders.ThreadSafeApplication = _application
            Return _application
        End Get
    End Property

    ''' <summary>Writes and loads the configuration once, and signs the connection in.</summary>
    Public Sub LoadConfiguration()
        ' Only the first call does the work. _loaded is set at the very end, so a call that fails
        ' partway lets a later call try again.
        If _loaded Then Return
        ' A new folder per run keeps runs from sharing files.
        Dim folder = Path.Combine(Path.GetTempPath(), "InsightCoreTests", Guid.NewGuid().ToString("N"))
        Dim configPath = Path.Combine(folder, "Config")
        Directory.CreateDirectory(configPath)
        ' The providers and .con files go in the folder; the list and function files go in its
        ' Config subfolder.
        File.WriteAllText(Path.Combine(folder, "Providers.xml"), ProvidersXml)
        File.WriteAllText(Path.Combine(folder, "Insight.con"), ConnectionsXml)
        File.WriteAllText(Path.Combine(configPath, "Lists.list"), ListsXml)
        File.WriteAllText(Path.Combine(configPath, "Functions.function"), FunctionsXml)
        ' The registry values point the configuration at the new files. The menu and feature files
        ' are cleared.
        RegistryManager.SetValue("ProviderFile", Path.Combine(folder, "Providers.xml"))
        RegistryManager.SetValue("ConfigurationFile", Path.Combine(folder, "Insight.con"))
        RegistryManager.SetValue("ConfigPath", configPath)
        RegistryManager.SetValue("InstallPath", folder)
        RegistryManager.SetValue("MenuFile", Nothing)
        RegistryManager.SetValue("FeatureFile", Nothing)
        ' Reset makes the configuration read the new files. Connections load before the lists and
        ' functions, whose entries name connection 1.
        ConfigurationManager.Reset()
        ConnectionManager.LoadFromConfigurationManager()
        ListManager.LoadFromConfigurationManager()
        FunctionManager.LoadFromConfigurationManager()
        ' Signs connection 1 in as insight, with the password passed encrypted.
        ConnectionManager.SetCredentials(ConnectionManager.GetConnection(1), "insight", Encryption.EncryptString("insight"), True)
        _loaded = True
    End Sub

    Public Function List(name As String) As List
        Return ConfigurationManager.Instance.Lists(name)
    End Function

    Public Function Connection() As Connection
        Return ConnectionManager.GetConnection(1)
    End Function

    ''' <summary>The arguments of a list item, as Excel gives them for its parameter values.</summary>
    Public Function Arguments(ParamArray values() As Object) As IEnumerable(Of IArgument)
        ' Goes through Application, so the provider is created first if it was not already.
        Return Application.CreateArgumentCollection(values)
    End Function

End Module
