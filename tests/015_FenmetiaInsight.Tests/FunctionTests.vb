Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The configured worksheet functions: BuildFunctions (run by activation) registers one function
''' per configured Function with Excel; a cell's formula calls it with its arguments and gets its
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
    Public Sub A_built_function_gives_its_query_result_in_a_cell_and_passes_an_error_argument_on()
        LoadFunctions()
        InsightAddIn.BuildFunctions()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("B1").Value = "North"

        sheet.Range("A1").Formula = "=REGIONBALANCE(B1)"
        sheet.Range("A2").Formula = "=REGIONBALANCE(NA())"

        Assert.Equal(1510.5, CDbl(sheet.Range("A1").Value))
        Assert.Equal(&H800A0000 + xlError.xlErrNA, CInt(sheet.Range("A2").Value))
        ' A cell the formula reads changes: the function runs again with the new value.
        sheet.Range("B1").Value = "South"
        Assert.Equal(0.0, CDbl(sheet.Range("A1").Value))
        Assert.Equal("North", ListItem.LI("North", 1, 1))
    End Sub

    <Fact>
    Public Sub The_formula_engine_runs_a_configured_function_in_formula_text()
        LoadFunctions()

        Assert.Equal(1510.5, CDbl(ExcelProviders.SpreadsheetGearApplication.Evaluate("=REGIONBALANCE(""North"")")))
    End Sub

End Class
