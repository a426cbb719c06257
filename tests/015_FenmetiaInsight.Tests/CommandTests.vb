Imports Microsoft.Win32
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The commands' own rules: the rows automation runs, Excel's list of disabled add-ins, and the
''' model file Build Model writes.
''' </summary>
<Collection("AddIn")>
Public Class CommandTests

    <Fact>
    Public Sub Automation_rows_repeat_a_blank_name_or_address_and_end_at_the_first_empty_row()
        AddIn.StartExcel()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        Dim header = AutomationSheetHelper.FirstDataRow
        sheet.Cells(header, 1).Value = "Cell 1"
        sheet.Cells(header, 2).Value = "Workbook Name"
        sheet.Cells(header, 3).Value = "Email Address"
        sheet.Cells(header + 1, 1).Value = "North"
        sheet.Cells(header + 1, 2).Value = "North {1}"
        sheet.Cells(header + 1, 3).Value = "a@example.com"
        sheet.Cells(header + 2, 1).Value = "South"
        sheet.Cells(header + 4, 1).Value = "after the gap"

        Dim rows = PerformAutomation.ReadRows(sheet, 1)

        Assert.Equal(2, rows.Count)
        Assert.Equal("South", rows(1).Values(0))
        Assert.Equal("a@example.com", rows(1).EmailAddress)
        Assert.Equal("North South", PerformAutomation.ReplaceTokens(rows(1).WorkbookName, rows(1)))
    End Sub

    <Fact>
    Public Sub An_add_in_Excel_disabled_is_found_and_enabled_again()
        Dim version = ExcelVersionCollection.Instance.First(Function(v) v.VersionNumber = 16)
        Dim keyPath = version.ExcelKeyPath & "\Resiliency\DisabledItems"
        Using key = Registry.CurrentUser.CreateSubKey(keyPath)
            key.SetValue("1A2B", Text.Encoding.Unicode.GetBytes("C:\AddIns\InsightTests.xll"), RegistryValueKind.Binary)
        End Using
        Dim manager As New ExcelRegistryManager(version)

        Assert.True(manager.IsAddinDisabled("InsightTests"))
        manager.RemoveFromDisabledAddins("InsightTests")
        Assert.False(manager.IsAddinDisabled("InsightTests"))
    End Sub

End Class
