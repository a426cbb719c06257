Imports ExcelDna.Integration

''' <summary>
''' The configured worksheet functions: BuildFunctions (run by activation) registers one function
''' per configured Function with Excel; Excel calls it with the cell's arguments and gets its
''' query's value from the local database. The formula engine (SpreadsheetGear) runs the same
''' functions in formula text.
''' </summary>
<Collection("AddIn")>
Public Class FunctionTests

    Private Const FunctionsXml As String = "<RootInfo><Functions>
  <Function Name=""REGIONBALANCE"" ConnectionNo=""1"">
    <Query><QueryText>SELECT SUM(balance) FROM customers WHERE region = @Region</QueryText></Query>
    <Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>
  </Function>
</Functions></RootInfo>"

    ''' <summary>The configuration with the functions file, loaded as activation loads it, and the data engine it starts.</summary>
    Friend Shared Sub LoadFunctions()
        AddIn.StartExcel()
        Dim con = AddIn.WriteConfiguration()
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(con), "Config", "Functions.function"), FunctionsXml)
        ConfigurationManager.Reset()
        ConnectionManager.LoadFromConfigurationManager()
        FunctionManager.LoadFromConfigurationManager()
        CategoryManager.LoadFromConfigurationManager(AppSettingshelpers.ProductName)
        ConnectionManager.SetCredentials(ConnectionManager.GetConnection(1), "insight", Encryption.EncryptString("insight"), True)
        Globals.DataEngine = New LocalDataEngine()
    End Sub

    <Fact>
    Public Sub A_built_function_gives_its_query_result_and_passes_an_error_argument_on()
        LoadFunctions()

        InsightAddIn.BuildFunctions()

        Dim registered = ExcelIntegration.Functions("REGIONBALANCE")
        Assert.IsType(Of InternalExecuteProxy1)(registered)
        Assert.Equal(1510.5, CDbl(registered.DynamicInvoke("North")))
        Assert.Equal(ExcelError.ExcelErrorNA, registered.DynamicInvoke(ExcelError.ExcelErrorNA))
        Assert.Equal(0.0, CDbl(InternalExecute.Execute("REGIONBALANCE", "South")))
        Assert.Equal("North", ListItem.LI("North", 1, 1))
    End Sub

    <Fact>
    Public Sub The_formula_engine_runs_a_configured_function_in_formula_text()
        LoadFunctions()

        Assert.Equal(1510.5, CDbl(ExcelProviders.SpreadsheetGearApplication.Evaluate("=REGIONBALANCE(""North"")")))
    End Sub

End Class
