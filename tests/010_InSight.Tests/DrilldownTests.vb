''' <summary>
''' A drill-down: the records behind a function's value, written on a sheet with a header row.
''' </summary>
<Collection("Insight")>
Public Class DrilldownTests

    Public Sub New()
        Dim unused = TestSetup.Application
        TestSetup.LoadConfiguration()
    End Sub

    <Fact>
    Public Sub Build_WritesTheRecordsOfTheFunctionsArguments()
        ' The first drill-down of REGIONBALANCE, whose query lists the customers of a region
        ' ordered by name.
        Dim drill = FunctionManager.GetFunction("REGIONBALANCE").Drilldowns.First()
        Dim sheet = TestSetup.Application.Workbooks.Add().Worksheets(0)
        ' "North" fills the drill-down's Region parameter.
        Dim drilldown As New DataDrilldown(sheet.Range("B2"), drill) With {.UserValues = {"North"}}

        drilldown.ExecuteQuery()
        ' The object type is set after the query has run and before Build writes the records.
        drilldown.ObjectType = XDIFObjectType.Drilldown
        Dim written = drilldown.Build()

        ' Two columns, a header row and two North records give B2:C4.
        Assert.Equal("$B$2:$C$4", written.Address(True, True))
        Assert.Equal({"name", "balance"}, {sheet.Range("B2").Value, sheet.Range("C2").Value})
        Assert.Equal({"Alpha Ltd", "Gamma Inc"}, {sheet.Range("B3").Value, sheet.Range("B4").Value})
        Assert.Equal(310.0, CDbl(sheet.Range("C4").Value))
    End Sub

End Class
