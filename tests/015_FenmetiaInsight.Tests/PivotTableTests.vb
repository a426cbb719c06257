Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The ribbon's PivotTable and Flattened PivotTable menus on the activated add-in with the shipped
''' configuration: a list's button is pressed as Excel presses it, the arguments dialog's OK runs
''' the list's query against the local database, and the pivot table is made in the Excel stand-in
''' from a pivot cache holding the query's records.
''' </summary>
<Collection("AddIn")>
Public Class PivotTableTests

    Private ReadOnly _sheet As IWorksheet

    Public Sub New()
        AddIn.ActivateBehindTheLicenceCheck()
        _sheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        _sheet.Range("B2").Select()
    End Sub

    ''' <summary>Presses the list's button, types the region into the arguments dialog and presses OK.</summary>
    Private Shared Sub Insert(menu As String, tag As String)
        Using guard As New DialogGuard(Function(f) Not TypeOf f Is ArgumentsDialog)
            AddIn.PressMenuButton(menu, tag)
            AddIn.PressOK("North")
            ' No error is shown (other tests' queued messages may close here).
            Assert.DoesNotContain(guard.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
    End Sub

    Private Function Values(address As String) As Object()
        Return DirectCast(_sheet.Range(address).Value, Object(,)).Cast(Of Object)().ToArray()
    End Function

    ''' <summary>
    ''' The list's columns (from the data model) are its row fields; with no aggregate it groups by
    ''' them, each item of the first collapsed to one row (a new column does not show its detail).
    ''' </summary>
    <Fact>
    Public Sub A_pivot_table_groups_the_lists_records_by_its_columns_at_the_active_cell()
        Insert("PivotTableDynamicMenu", "Customers")

        Assert.Equal(1, _sheet.PivotTables().Count)
        Assert.Equal({"name", "balance", "Alpha Ltd", Nothing, "Gamma Inc", Nothing}, Values("B2:C4"))
        Assert.IsType(Of PivotTable)(RangeHelpers.GetDataObject(_sheet.Range("B3")))
    End Sub

    <Fact>
    Public Sub A_flattened_pivot_table_holds_the_records_for_the_fields_the_user_lays_out_in_tabular_form()
        Insert("FlattenedPivotTableDynamicMenu", "Customers")

        Dim pivot = _sheet.PivotTables()(0)
        Assert.Equal(2, pivot.PivotCache().RecordSet.RecordCount)
        Assert.Null(_sheet.Range("B2").Value)
        ' Tabular form heads the field's column with its name (compact form would say Row Labels).
        pivot.PivotFields()("name").Orientation = XlPivotFieldOrientation.xlRowField
        Assert.Equal({"name", "Alpha Ltd", "Gamma Inc"}, Values("B2:B4"))
    End Sub

    ''' <summary>
    ''' A pivot table groups by its columns without an aggregate, each item collapsed to one row,
    ''' and totals its aggregated column per item and overall (the columns and their aggregates as
    ''' the query editor gives them).
    ''' </summary>
    <Fact>
    Public Sub A_pivot_table_totals_its_aggregated_column_for_each_item_of_its_grouped_column()
        Dim list = ListManager.Lists("Customers")
        Dim result As New System.Data.DataTable()
        result.Columns.Add("name")
        result.Columns.Add("balance", GetType(Decimal))
        Dim items = SelectItem.GetSelectItemsFromExecutionResult(result)
        items(1).Group = "Sum"
        Dim settings As New ArgumentsDialogValues(XDIFObjectType.PivotTable, list) With {.UserValues = {"North"}}
        settings.SetQueryItems(items, New SortItemCollection(), New FilterItemCollection())

        ' As the options editor does it, with Excel held in manual mode.
        Using state As New ExcelStateManager
            state.SetToManual()
            ListAndTableFunctions.UpdateObject(New PivotTable(_sheet.Range("B2"), list, XDIFObjectType.PivotTable), settings)
            state.RestoreFromManual()
        End Using

        Assert.Equal({"name", "balance", "Sum of balance", "Alpha Ltd", Nothing, 1200.5, "Gamma Inc", Nothing, 310.0, "Grand Total", Nothing, 1510.5}, Values("B2:D5"))
    End Sub

    ''' <summary>
    ''' Excel cannot make a pivot table on a protected sheet: both pivot menus say so before asking
    ''' for anything, and nothing is inserted.
    ''' </summary>
    <Theory>
    <InlineData("PivotTableDynamicMenu")>
    <InlineData("FlattenedPivotTableDynamicMenu")>
    Public Sub A_pivot_table_is_refused_on_a_protected_sheet(menu As String)
        _sheet.Protect()
        Dim messages As New List(Of String)
        Using guard As New DialogGuard(Nothing, Sub(f)
                                                   messages.Add(String.Join(" ", {"MessageLabel", "DetailTextbox"}.SelectMany(Function(n) f.Controls.Find(n, True)).Select(Function(c) c.Text)))
                                                   f.Close()
                                               End Sub)
            AddIn.PressMenuButton(menu, "Customers")
            Assert.DoesNotContain(guard.Closed, Function(title) title.StartsWith("ArgumentsDialog"))
        End Using

        Assert.Contains(messages, Function(m) m.Contains("Cannot Insert Pivot Into Protected Sheet"))
        Assert.Equal(0, _sheet.PivotTables().Count)
    End Sub

    <Fact>
    Public Sub A_pivot_table_on_a_sheet_protected_since_is_not_edited()
        Insert("PivotTableDynamicMenu", "Customers")
        Dim pivot = DirectCast(RangeHelpers.GetDataObject(_sheet.Range("B3")), PivotTable)
        _sheet.Protect()

        Dim ex = Assert.Throws(Of InsightException)(Sub() ListAndTableFunctions.UpdatePivotTable(pivot, Nothing))

        Assert.Equal("Cannot Edit Pivot On Protected Sheet", ex.Message)
        Assert.Empty(Application.OpenForms.OfType(Of ArgumentsDialog)())
    End Sub

End Class
