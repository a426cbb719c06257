Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Drill-downs: written on a sheet of their own (the cell drilled into keeps its formula); Delete
''' Drill-downs (the ribbon's button), once confirmed, removes those sheets and keeps the others.
''' </summary>
<Collection("AddIn")>
Public Class DrillDownTests

    Private Const FunctionsXml As String = "<RootInfo><Functions>
  <Function Name=""REGIONBALANCE"" ConnectionNo=""1"">
    <Query><QueryText>SELECT SUM(balance) FROM customers WHERE region = @Region</QueryText></Query>
    <Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>
    <DrillDowns><DrillDown Name=""RegionCustomers"" Caption=""Customers"" ConnectionNo=""1"" AutoGenerateColumns=""true"">
      <DrillDownQuery><QueryText>SELECT name, balance FROM customers WHERE region = @Region ORDER BY name</QueryText></DrillDownQuery>
      <Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>
    </DrillDown></DrillDowns>
  </Function>
</Functions></RootInfo>"

    ''' <summary>A drill-down of the function's cell on a sheet of its own, as the Drill Down command writes it.</summary>
    Private Shared Function DrillDown(book As IWorkbook, cell As IRange) As String
        Dim drill As New DataDrilldown(cell, FunctionManager.GetFunction("REGIONBALANCE").Drilldowns.First()) With {.UserValues = {"North"}}
        drill.ExecuteQuery()
        drill.ObjectType = XDIFObjectType.Drilldown
        Dim sheetName = ExcelSheetManager.InsertSheet(book, Nothing, Nothing, Nothing, True)
        drill.SaveDefinition(sheetName)
        drill.Build()
        Return sheetName
    End Function

    <Fact>
    Public Sub Delete_drill_downs_removes_the_drill_down_sheets_only()
        AddIn.ActivateBehindTheLicenceCheck()
        AddIn.UseConfigurationFile("Regions.function", FunctionsXml)
        Dim book = ExcelProviders.Application.Workbooks.Add()
        Dim report As IWorksheet = book.Worksheets(0)
        report.Range("A1").Formula = "=REGIONBALANCE(""North"")"
        Dim drilled = DrillDown(book, report.Range("A1"))
        Assert.Equal("Alpha Ltd", book.Worksheets(drilled).Range("A2").Value)
        Assert.Equal("=REGIONBALANCE(""North"")", report.Range("A1").Formula)

        Using user = LockFormulasTests.User()
            Call New InsightRibbon().DeleteDrillDownButton_Action(Nothing)

            Assert.DoesNotContain(user.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
        Assert.Equal({report.Name}, book.Worksheets.Cast(Of IWorksheet)().Select(Function(s) s.Name))
    End Sub

End Class
