Imports System.Collections.Concurrent
Imports System.IO
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Configuration

''' <summary>
''' The NetSuite ribbon as the host runs it with the add-in: loaded (onLoad), told of the add-in's
''' connections tested and activation, its controls pressed; over a NetSuite connection as the add-in
''' loads it from its configuration.
''' </summary>
Friend NotInheritable Class RibbonHost


    ''' <summary>The ribbon as Office hands it to onLoad; keeps what the add-in invalidates.</summary>
    Friend NotInheritable Class RibbonUI
        Implements IRibbonUI
        Public ReadOnly Invalidated As New ConcurrentQueue(Of String)
        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            Invalidated.Enqueue("")
        End Sub
        Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
            Invalidated.Enqueue(ControlID)
        End Sub
    End Class


    ''' <summary>The providers file is loaded once, as the add-in loads it.</summary>
    Private Shared _providersLoaded As Boolean

    ''' <summary>
    ''' A NetSuite connection as the add-in loads it from its providers and .con files (account and
    ''' role given, no URLs, no token yet), with the user's credentials.
    ''' </summary>
    Friend Shared Function NetSuiteConnection() As Connection
        Dim folder = Path.Combine(Path.GetTempPath(), "NetSuiteRibbonTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim providers = Path.Combine(folder, "Providers.xml"), con = Path.Combine(folder, "Insight.con")
        If Not _providersLoaded Then
            File.WriteAllText(providers,
                <RootInfo><DataProviders>
                    <DataProvider Name="B4E0B179-FF74-4460-AA57-9AB7D18B7537" Description="NetSuite" Type="System.Data.Odbc.OdbcConnection" Assembly="System.Data" ParameterPrefix="?">
                        <Parameters><Parameter Name="NetSuiteAccountNo"/><Parameter Name="NetSuiteRoleId"/></Parameters>
                    </DataProvider>
                </DataProviders></RootInfo>.ToString())
            ConfigurationManager.Instance.LoadFile(New ConfigurationFile(providers))
            _providersLoaded = True
        End If
        File.WriteAllText(con,
            <RootInfo>
                <Connections>
                    <Connection ConnectionNo="1" DataProviderName="B4E0B179-FF74-4460-AA57-9AB7D18B7537" Description="NetSuite">
                        <Parameters>
                            <Parameter Name="NetSuiteAccountNo" DefaultValue="TSTDRV1234"/>
                            <Parameter Name="NetSuiteRoleId" DefaultValue="3"/>
                        </Parameters>
                    </Connection>
                </Connections>
                <Licenses><License Name="Insight" MaxUserCount="5"/></Licenses>
            </RootInfo>.ToString())
        RegistryManager.SetValue("ConfigurationFile", con)
        HelperFunctions.ConnectionFilePath = con
        Assert.True(HelperFunctions.ReloadConnectionFile())
        ConnectionManager.LoadFromConfigurationManager()
        Dim connection = ConnectionManager.GetConnection(1)
        ConnectionManager.SetCredentials(connection, "jane.smith@example.com", Encryption.EncryptString("Passw0rd!"), True)
        Return connection
    End Function


    ''' <summary>The ribbon's control as Office hands it to a callback: its id and tag from the XML.</summary>
    Friend NotInheritable Class RibbonControl
        Implements IRibbonControl
        Public Property Id As String Implements IRibbonControl.Id
        Public Property Tag As String Implements IRibbonControl.Tag
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
    End Class


    ''' <summary>Presses a control as the host does: refused while its getEnabled says no, else its onAction.</summary>
    Friend Shared Sub Press(ribbon As NetSuiteRibbon, id As String)
        Dim element = XDocument.Parse(ribbon.GetCustomUI("Microsoft.Excel.Workbook")).Descendants().Single(Function(e) e.Attribute("id")?.Value = id)
        Dim control As New RibbonControl With {.Id = id, .Tag = element.Attribute("tag")?.Value}
        Assert.True(CBool(GetType(NetSuiteRibbon).GetMethod(element.Attribute("getEnabled").Value).Invoke(ribbon, {control})), $"{id} is disabled")
        GetType(NetSuiteRibbon).GetMethod(element.Attribute("onAction").Value).Invoke(ribbon, {control})
    End Sub

    ''' <summary>
    ''' The ribbon loaded, and the add-in's connections tested and activated, as the add-in raises them
    ''' (its URLs, a token and the custom segments are then in place).
    ''' </summary>
    Friend Shared Function Start() As NetSuiteRibbon
        Call NetSuiteConnection()
        Dim ribbon As New NetSuiteRibbon()
        ribbon.Ribbon_Loaded(New RibbonUI())
        NetSuiteRibbon.Insight_AddIn_ConnectionsTested(EventArgs.Empty)
        NetSuiteRibbon.InsightAddIn_Activated(EventArgs.Empty)
        Return ribbon
    End Function

End Class
