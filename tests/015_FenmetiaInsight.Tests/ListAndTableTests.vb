Imports ExcelDna.Integration
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Lists inserted from the configuration (the ribbon's list menus): the arguments dialog asks for
''' the parameters, its OK runs the query against the local database, and the list is written
''' into the sheet through the Excel provider; a query that fails is reported and written nowhere.
''' </summary>
<Collection("AddIn")>
Public Class ListAndTableTests

    Private Const ListsXml As String = "<RootInfo><Lists>" &
        "<List Name=""Customers"" DisplayName=""Customers"" ConnectionNo=""1"">" &
        "<Query><QueryText>SELECT name, balance FROM customers WHERE region = @Region ORDER BY name</QueryText></Query>" &
        "<Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters></List>" &
        "<List Name=""Broken"" DisplayName=""Broken"" ConnectionNo=""1"">" &
        "<Query><QueryText>SELECT name FROM no_such_table</QueryText></Query></List>" &
        "</Lists></RootInfo>"

    Private ReadOnly _sheet As IWorksheet

    ''' <summary>
    ''' The add-in activated behind the licence check, then pointed at a configuration with these
    ''' lists, loaded as activation loads it (the user signed in to the connection).
    ''' </summary>
    Public Sub New()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim con = AddIn.WriteConfiguration()
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(con), "Config", "Lists.list"), ListsXml)
        ConfigurationManager.Load()
        InsightAddIn.ResetManagers()
        ConnectionManager.SetCredentials(ConnectionManager.GetConnection(1), "insight", Encryption.EncryptString("insight"), True)
        _sheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        _sheet.Range("B2").Select()
    End Sub

    <Fact>
    Public Sub A_vertical_list_writes_the_rows_of_its_query_under_a_header_row()
        Using guard As New DialogGuard(Function(f) Not TypeOf f Is ArgumentsDialog)
            ListAndTableFunctions.InsertList(New DataList(_sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.VerticalList))
            AddIn.PressOK("North")

            Assert.Empty(guard.Closed)
        End Using

        Assert.Equal({"name", "balance"}, {_sheet.Range("B2").Value, _sheet.Range("C2").Value})
        Assert.Equal({"Alpha Ltd", "Gamma Inc"}, {_sheet.Range("B3").Value, _sheet.Range("B4").Value})
        Assert.Equal(310.0, CDbl(_sheet.Range("C4").Value))
        Assert.NotNull(DestinationRangeHelpers.GetDestinationRangeName(_sheet.Range("C4")))
    End Sub

    <Fact>
    Public Sub A_query_that_fails_is_reported_and_nothing_is_written()
        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            ListAndTableFunctions.InsertList(New DataList(_sheet.Range("B2"), ListManager.Lists("Broken"), XDIFObjectType.VerticalList))
            AddIn.PressOK()

            Assert.Contains(guard.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
        ' The dialog is offered again to correct the values; cancelling it leaves the sheet alone.
        Application.OpenForms.OfType(Of ArgumentsDialog)().Single().CloseButton.PerformClick()

        Assert.Null(_sheet.Range("B2").Value)
        Assert.Null(DestinationRangeHelpers.GetDestinationRangeName(_sheet.Range("B2")))
    End Sub

End Class
