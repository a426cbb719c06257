Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The ribbon's Insert menus on the activated add-in with the shipped configuration: a list as a
''' column, as a row and as a pop-up, and a table, each pressed as Excel presses the button its
''' dynamic menu shows; the arguments dialog's OK runs the query against the local database and
''' the object is written into the sheet through the Excel provider.
''' </summary>
<Collection("AddIn")>
Public Class ListInsertTests

    Private ReadOnly _sheet As IWorksheet

    Public Sub New()
        AddIn.ActivateBehindTheLicenceCheck()
        _sheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        _sheet.Range("B2").Select()
    End Sub

    ''' <summary>
    ''' Presses the menu's button, and OK in the arguments dialog if one opens; returns the
    ''' messages shown meanwhile.
    ''' </summary>
    Private Shared Function Insert(menu As String, tag As String, Optional value As String = Nothing) As List(Of String)
        Using guard As New DialogGuard(Function(f) Not TypeOf f Is ArgumentsDialog)
            AddIn.PressMenuButton(menu, tag)
            If Application.OpenForms.OfType(Of ArgumentsDialog)().Any() Then AddIn.PressOK(value)
            Return guard.Closed
        End Using
    End Function

    Private Function Values(address As String) As Object()
        Return _sheet.Range(address).Cells.Cast(Of IRange)().Select(Function(c) c.Value).ToArray()
    End Function

    <Fact>
    Public Sub A_list_as_a_column_writes_its_rows_under_a_header_row()
        Assert.Empty(Insert("VerticalListDynamicMenu", "Customers", "North"))

        Assert.Equal({"name", "balance", "Alpha Ltd", 1200.5, "Gamma Inc", 310.0}, Values("B2:C4"))
        Assert.Null(_sheet.Range("B5").Value)
    End Sub

    <Fact>
    Public Sub A_list_as_a_row_writes_its_rows_across_after_a_header_column()
        Assert.Empty(Insert("HorizontalListDynamicMenu", "Customers", "North"))

        Assert.Equal({"name", "Alpha Ltd", "Gamma Inc", "balance", 1200.5, 310.0}, Values("B2:D3"))
        Assert.Null(_sheet.Range("B4").Value)
    End Sub

    <Fact>
    Public Sub A_list_as_a_pop_up_puts_its_header_and_first_value_in_an_empty_sheet()
        Assert.Empty(Insert("ValidationListDynamicMenu", "Regions"))

        Assert.Equal({"region", "East"}, Values("B2:B3"))
        Assert.True(RangeHelpers.IsValidationList(_sheet.Range("B3")))
    End Sub

    <Fact>
    Public Sub A_table_writes_a_column_a_record_after_its_field_names_as_an_Excel_table()
        Assert.Empty(Insert("TableDynamicMenu", "CustomerBalances", "North"))

        Assert.Equal({"customer_id", 1.0, 3.0, "name", "Alpha Ltd", "Gamma Inc", "region", "North", "North", "balance", 1200.5, 310.0}, Values("B2:D5"))
        Assert.Equal("$B$2:$D$5", _sheet.ListObjects.Cast(Of IListObject)().Single().Range.Address)
    End Sub

    <Fact>
    Public Sub A_list_whose_query_returns_no_rows_writes_its_header_row_only()
        Assert.Empty(Insert("VerticalListDynamicMenu", "Customers", "West"))

        Assert.Equal({"name", "balance", Nothing, Nothing}, Values("B2:C3"))
        Assert.NotNull(DestinationRangeHelpers.GetDestinationRangeName(_sheet.Range("B2")))
    End Sub

    <Fact>
    Public Sub An_insert_into_an_existing_list_is_refused_and_leaves_it_as_it_is()
        Assert.Empty(Insert("VerticalListDynamicMenu", "Customers", "North"))
        _sheet.Range("B3").Select()

        Assert.Equal(1, Insert("VerticalListDynamicMenu", "Regions").Count)
        Assert.Equal(1, Insert("ValidationListDynamicMenu", "Regions").Count)
        Assert.Equal(1, Insert("TableDynamicMenu", "CustomerBalances").Count)

        Assert.Equal({"name", "balance", "Alpha Ltd", 1200.5, "Gamma Inc", 310.0}, Values("B2:C4"))
        Assert.Empty(_sheet.ListObjects.Cast(Of IListObject)())
    End Sub

    <Fact>
    Public Sub No_list_is_inserted_into_the_automation_sheet()
        Dim automation = _sheet.Parent.Worksheets(AutomationSheetHelper.CreateAutomationSheet())
        automation.Activate()
        automation.Range("B2").Select()

        Assert.Equal(1, Insert("VerticalListDynamicMenu", "Customers").Count)
        Assert.Equal(1, Insert("ValidationListDynamicMenu", "Regions").Count)

        Assert.Null(automation.Range("B2").Value)
        Assert.Null(DestinationRangeHelpers.GetDestinationRangeName(automation.Range("B2")))
    End Sub

End Class
