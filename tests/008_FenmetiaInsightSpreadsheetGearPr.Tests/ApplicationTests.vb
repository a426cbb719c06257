''' <summary>
''' The formula engine as the add-in creates it (New SpreadsheetGearProvider.Application) and the
''' wrappers the engine's workbooks, sheets and ranges come back in.
''' </summary>
Public Class ApplicationTests

    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test works on a fresh engine and
    ''' workbook.
    ''' </summary>
    Private ReadOnly _app As IApplication = New Fenmetia.Insight.SpreadsheetGearProvider.Application()

    <Fact>
    Public Sub Evaluate_gives_the_value_of_formula_text()
        Assert.Equal(6.0, _app.Evaluate("=SUM(1,2,3)"))
        Assert.Equal("ab", _app.Evaluate("=CONCATENATE(""a"",""b"")"))
    End Sub

    <Fact>
    Public Sub Evaluate_gives_an_error_as_the_host_does()
        Dim result = _app.Evaluate("=1/0")
        Assert.True(_app.IsError(result))
        ' An error comes back as the host's error integer: the base &H800A0000 plus the xlError
        ' code, here the code for division by zero.
        Assert.Equal(CInt(&H800A0000) + xlError.xlErrDiv0, result)
    End Sub

    <Fact>
    Public Sub A_configured_function_that_cannot_run_gives_NA()
        ' Without a connection the function's query cannot run; the engine shows "getting data",
        ' handed on as #N/A. Were the function not registered, the formula would give #NAME?.
        Dim functions = Fenmetia.Insight.Configuration.FunctionManager.Functions
        ' A function with only a name is added to the shared FunctionManager list and is removed
        ' again in Finally so that other tests do not see it.
        Dim noConnection As New Fenmetia.Insight.Configuration.Function(New Fenmetia.Insight.Configuration.FunctionInfo With {.Name = "NOCONNECTION"})
        functions.Add(noConnection)
        Try
            Assert.Equal(CInt(&H800A0000) + xlError.xlErrNA, _app.Evaluate("=NOCONNECTION(1)"))
            ' #N/A carries through arithmetic, so adding 1 still gives #N/A.
            Assert.Equal(CInt(&H800A0000) + xlError.xlErrNA, _app.Evaluate("=NOCONNECTION(1)+1"))
        Finally
            functions.Remove(noConnection)
        End Try
    End Sub

    <Fact>
    Public Sub Ranges_count_rows_and_columns_from_one()
        ' For B2:D5, Rows(2) is sheet row 3 and Columns(2) is column C, so indexes count from one
        ' within the range.
        Dim range = _app.ActiveSheet.Range("B2:D5")
        Assert.Equal(2, range.Column)
        Assert.Equal(4, range.ColumnLast)
        Assert.Equal(5, range.RowLast)
        Assert.Equal("$B$3:$D$3", range.Rows(2).Address)
        Assert.Equal("$C$2:$C$5", range.Columns(2).Address)
        Assert.Equal("$C$3", range.Item(2, 2).Address)
    End Sub

    <Fact>
    Public Sub SpecialCells_gives_the_formula_cells_or_Nothing()
        Dim sheet = _app.ActiveSheet
        sheet.Range("A1").Value = 2.0
        ' With no formulas in A1:C3, SpecialCells gives Nothing, where Excel itself would raise an
        ' error.
        Assert.Null(sheet.Range("A1:C3").SpecialCells(XlCellType.xlCellTypeFormulas))
        sheet.Range("B2").Formula = "=A1*2"
        sheet.Range("C3").Formula = "=B2+1"
        Assert.Equal("$B$2,$C$3", sheet.Range("A1:C3").SpecialCells(XlCellType.xlCellTypeFormulas).Address)
        ' C3 = B2 + 1 = A1 × 2 + 1 = 2 × 2 + 1 = 5, so the formulas are calculated.
        Assert.Equal(5.0, sheet.Range("C3").Value)
    End Sub

    <Fact>
    Public Sub SaveAs_writes_the_format_asked_for()
        Dim book = _app.ActiveWorkbook
        _app.ActiveSheet.Range("A1").Value = 7.0
        _app.ActiveSheet.Range("B1").Value = "x"
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Try
            book.SaveAs(file & ".xlsx", XlFileFormat.xlOpenXMLWorkbook)
            Assert.True(book.Saved)
            ' Reopening reads A1 back from the file; Worksheets(0) shows that sheets are counted
            ' from zero here.
            Assert.Equal(7.0, _app.Workbooks.Open(file & ".xlsx").Worksheets(0).Range("A1").Value)
            book.SaveAs(file & ".csv", XlFileFormat.xlCSV)
            ' The CSV holds the sheet's one row: 7 and x joined by a comma.
            Assert.Equal("7,x", IO.File.ReadAllText(file & ".csv").Trim())
        Finally
            ' Deletes whichever of the two files exists, even if an assertion failed first.
            For Each f In {file & ".xlsx", file & ".csv"}
                If IO.File.Exists(f) Then IO.File.Delete(f)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub A_name_is_found_by_its_whole_name_not_by_its_ending()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        ' "GrandTotal" ends with "Total", so the lookup must choose the exact name at B1, not the
        ' one at A1.
        Using saved As New ClosedXML.Excel.XLWorkbook()
            saved.AddWorksheet("Sheet1")
            saved.DefinedNames.Add("GrandTotal", "Sheet1!$A$1")
            saved.DefinedNames.Add("Total", "Sheet1!$B$1")
            saved.SaveAs(file)
        End Using
        Try
            Assert.Equal("$B$1", _app.Workbooks.Open(file).Names("Total").RefersToRange.Address)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
