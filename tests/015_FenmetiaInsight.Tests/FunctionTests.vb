Imports ExcelDna.Integration

''' <summary>
''' The configured worksheet functions: BuildFunctions (run by activation) registers one function
''' per configured Function with Excel; Excel calls it with the cell's arguments and gets its
''' query's value from the local database. The formula engine (SpreadsheetGear) runs the same
''' functions in formula text.
''' </summary>
<Collection("AddIn")>
Public Class FunctionTests

    ''' <summary>The add-in activated (behind the licence check) with the shipped configuration and its functions.</summary>
    Friend Shared Sub LoadFunctions()
        AddIn.ActivateBehindTheLicenceCheck()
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
