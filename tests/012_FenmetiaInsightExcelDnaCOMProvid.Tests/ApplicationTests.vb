Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The provider over the in-process Excel, created as the add-in creates it: the host's
''' CreateObject("Excel.Application") wrapped in a provider Application.
''' </summary>
Public Class ApplicationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own Excel
    ''' object and provider here, and Dispose runs after that test.
    ''' </summary>
    Private ReadOnly _excel As Object = CreateObject("Excel.Application")
    ''' <summary>
    ''' isWrapping:=True builds the long-lived provider that the event tests subscribe to.
    ''' ShortLivedWrapperRaisesNoEvents shows that a provider built without this flag relays no
    ''' SheetChange.
    ''' </summary>
    Private ReadOnly _application As New Application(_excel, isWrapping:=True)

    ''' <summary>
    ''' Only the provider is disposed here. _excel itself is not released in this method.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _application.Dispose()
    End Sub

    <Fact>
    Public Sub AddsWorkbookAndSheets()
        Dim book As IWorkbook = _application.Workbooks.Add()
        Dim added As IWorksheet = book.Worksheets.Add()

        ' A new workbook starts with one sheet, so one Add gives 2. The added sheet also becomes
        ' the active sheet, which the next assert checks.
        Assert.Equal(2, book.Worksheets.Count)
        Assert.Equal(added.Name, _application.ActiveSheet.Name)
        Assert.Equal(book.Name, _application.ActiveWorkbook.Name)
        ' Worksheets is zero-based when indexed and enumerates in the same order, so index 0 and
        ' First() name the same sheet.
        Assert.Equal(book.Worksheets(0).Name, book.Worksheets.First().Name)
    End Sub

    <Fact>
    Public Sub SavesAndOpensWorkbook()
        ' A fresh GUID name keeps this run's file from clashing with a file left by an earlier
        ' run.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        Dim book As IWorkbook = _application.Workbooks.Add()
        book.Worksheets(0).Range("A1").Value = "kept"
        book.SaveAs(file)
        ' The workbook is closed before Open, so the reopened workbook and its A1 are read back
        ' from the saved file.
        book.Close()
        Try
            Dim opened As IWorkbook = _application.Workbooks.Open(file)

            Assert.Equal("kept", opened.Worksheets(0).Range("A1").Value)
            Assert.Equal(file, opened.FullName)
        Finally
            ' Finally deletes the temp file even when an assert fails.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub WritesValuesAndReadsCalculatedFormula()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Value = 2
        ' Cells(row, column) counts from 1, so (2, 1) is A2.
        sheet.Cells(2, 1).Value = 3
        sheet.Range("A3").Formula = "=SUM(A1:A2)"

        ' The sum 2 + 3 comes back as the Double 5.0, not as an Integer.
        Assert.Equal(5.0, sheet.Range("A3").Value)
        Assert.Equal("=SUM(A1:A2)", sheet.Range("A3").Formula)
        ' Evaluate resolves A3 on the active sheet, giving 5 * 2 = 10.0.
        Assert.Equal(10.0, _application.Evaluate("=A3*2"))
        ' CurrentRegion grows from A1 over the contiguous filled block A1:A3 and reports it as an
        ' absolute address.
        Assert.Equal("$A$1:$A$3", sheet.Range("A1").CurrentRegion.Address)
    End Sub

    <Fact>
    Public Sub DefinesAndReadsNames()
        Dim book As IWorkbook = _application.Workbooks.Add()
        Dim sheet As IWorksheet = book.Worksheets(0)
        sheet.Range("B2").Value = 7

        ' The new workbook's first sheet carries its default name Sheet1, which is why the
        ' expected RefersTo text reads that way.
        book.Names.Add("Total", sheet.Range("B2"))

        Assert.Equal("=Sheet1!$B$2", book.Names("Total").RefersTo)
        Assert.Equal("$B$2", book.Names(0).RefersToRange.Address)
        ' Application.Range resolves a workbook name, so "Total" reads B2's 7 back as a Double.
        Assert.Equal(7.0, _application.Range("Total").Value)
        ' Looking up an unknown name gives Nothing instead of throwing.
        Assert.Null(book.Names("Missing"))
    End Sub

    <Fact>
    Public Sub RelaysSheetChangeAndSelectionChange()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        Dim changed As String = Nothing
        Dim selected As String = Nothing
        ' The handlers are attached to the long-lived provider. Each one records sheet name and
        ' absolute address so a single string can be compared.
        AddHandler _application.SheetChange, Sub(sh, target) changed = sh.Name & "!" & target.Address
        AddHandler _application.SheetSelectionChange, Sub(sh, target) selected = sh.Name & "!" & target.Address

        sheet.Range("C3").Value = "x"
        ' When a multi-cell range is selected, ActiveCell is its top-left cell, D4.
        sheet.Range("D4:E5").Select()

        Assert.Equal("Sheet1!$C$3", changed)
        Assert.Equal("Sheet1!$D$4:$E$5", selected)
        Assert.Equal("$D$4", _application.ActiveCell.Address)
    End Sub

    <Fact>
    Public Sub ShortLivedWrapperRaisesNoEvents()
        Dim changes As Integer = 0
        ' This provider is built without isWrapping, and the Using block disposes it before the
        ' assert.
        Using other As New Application(_excel)
            AddHandler other.SheetChange, Sub(sh, target) changes += 1
            other.Workbooks.Add().Worksheets(0).Range("A1").Value = 1
        End Using

        ' The handler never ran, even though the value in A1 changed.
        Assert.Equal(0, changes)
    End Sub

    <Fact>
    Public Sub RunsMacroByName()
        ' _excel is typed Object, so RegisterMacro is resolved at run time on the Excel object.
        _excel.RegisterMacro("Twice", New Func(Of Double, Double)(Function(x) x * 2))

        ' Run passes 4 to the registered function, which doubles it to 8.0.
        Assert.Equal(8.0, _application.Run("Twice", 4))
        Dim ex = Assert.Throws(Of COMException)(Sub() _application.Run("NoSuchMacro"))
        ' The test pins the exact COM error code returned for an unknown macro name.
        Assert.Equal(&H800A03EC, ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub WholeSheetCountIsClampedAndFindMissesGiveNothing()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        sheet.Range("B7").Value = "needle"

        ' A whole sheet holds more cells than an Integer can count, so Count returns
        ' Integer.MaxValue instead of overflowing.
        Assert.Equal(Integer.MaxValue, sheet.Cells().Count)
        Assert.Equal("$B$7", sheet.Cells().Find("needle").Address)
        ' A Find that matches nothing gives Nothing, not an exception.
        Assert.Null(sheet.Cells().Find("hay"))
        ' Range(row, column) counts from 1, so row 0 throws ArgumentOutOfRangeException. A
        ' Function lambda is used because Range returns a value.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() sheet.Range(0, 1))
    End Sub

    <Fact>
    Public Sub EnumeratesCellsRowByRow()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)

        ' Enumeration goes across each row before moving down: A1, B1, then A2, B2.
        Dim addresses = sheet.Range("A1:B2").Select(Function(cell) cell.Address).ToList()

        Assert.Equal({"$A$1", "$B$1", "$A$2", "$B$2"}, addresses)
    End Sub

    <Fact>
    Public Sub FillsFormulasDownAsAFill()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        ' The 3×1 array fills A1:A3 in one assignment, one row per inner array.
        sheet.Range("A1:A3").Value = New Object(,) {{1}, {2}, {3}}
        sheet.Range("B1").Formula = "=A1*2"

        ' B1 is the source, filled over B1:B3. Relative references shift, so B3 becomes =A3*2,
        ' which is 3 * 2 = 6.
        sheet.Range("B1:B3").AutoFillFormulas(sheet.Range("B1"))

        Assert.Equal("=A3*2", sheet.Range("B3").Formula)
        Assert.Equal(6.0, sheet.Range("B3").Value)
    End Sub

    <Fact>
    Public Sub KeepsNotesAndListValidation()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Note = "remember"
        ' For a list validation, Formula1 holds the comma-separated items.
        sheet.Range("B1").Validation.Add(XlDVType.xlValidateList, AlertStyle.xlValidAlertStop, XlFormatConditionOperator.xlBetween, "a,b,c")

        Assert.Equal("remember", sheet.Range("A1").Note)
        ' Setting an empty note clears it. Reading it afterwards gives String.Empty, not Nothing.
        sheet.Range("A1").Note = ""
        Assert.Equal(String.Empty, sheet.Range("A1").Note)
        Assert.Equal("a,b,c", sheet.Range("B1").Validation.Formula1)
        ' Validation.Type is compared as an Integer, so the enum value is cast.
        Assert.Equal(CInt(XlDVType.xlValidateList), sheet.Range("B1").Validation.Type)
    End Sub

    <Fact>
    Public Sub ListsTablesWithTheirRows()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        ' One header row plus two data rows.
        sheet.Range("A1:B3").Value = New Object(,) {{"Id", "Name"}, {1, "x"}, {2, "y"}}
        ' Add returns the new table, so it is named in the same statement.
        sheet.ListObjects.Add(xlListObjectSourceType.xlSrcRange, sheet.Range("A1:B3")).Name = "People"

        Dim table As IListObject = sheet.ListObjects.Single()

        Assert.Equal("People", table.Name)
        ' ListRows leaves out the header, so the 3 rows give 2.
        Assert.Equal(2, table.ListRows.Count)
        Assert.Equal({"Id", "Name"}, table.ListColumns.Select(Function(c) c.Name).ToArray())
        ' Any cell inside the table reports its ListObject.
        Assert.Equal("People", sheet.Range("B2").ListObject.Name)
    End Sub

    <Fact>
    Public Sub FiltersAListAndTurnsTheFilterOff()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1:A3").Value = New Object(,) {{"Kind"}, {"x"}, {"y"}}

        ' The first call turns the filter on for the region around A1. The second call filters
        ' column 1 to "x", which hides row 3 ("y").
        sheet.Range("A1").AutoFilter()
        sheet.Range("A1:A3").AutoFilter(1, "x")

        Assert.True(sheet.AutoFilterMode)
        Assert.Equal("$A$1:$A$3", sheet.AutoFilter.Range.Address)
        Assert.Equal("x", sheet.AutoFilter.Filters(0).Criteria1)
        Assert.True(sheet.Rows(3).Hidden)
        ' Turning AutoFilterMode off sets AutoFilter to Nothing and shows the hidden rows again.
        sheet.AutoFilterMode = False
        Assert.Null(sheet.AutoFilter)
        Assert.False(sheet.Rows(3).Hidden)
    End Sub

    <Fact>
    Public Sub RecognisesCellErrors()
        Dim sheet As IWorksheet = _application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Formula = "=1/0"

        ' =1/0 leaves an error value in the cell, which IsError recognises.
        Assert.True(_application.IsError(sheet.Range("A1").Value))
        Assert.False(_application.IsError(2007))
    End Sub

    <Fact>
    Public Sub AHandlerKeepsAWorkbookOpenByCancellingItsClose()
        Dim book As IWorkbook = _application.Workbooks.Add()
        Dim count As Integer = _application.Workbooks.Count
        ' KeepOpen cancels the close, so the workbook count stays what it was before Close.
        AddHandler _application.WorkbookBeforeClose, AddressOf KeepOpen

        book.Close()

        Assert.Equal(count, _application.Workbooks.Count)
    End Sub

    ''' <summary>
    ''' Cancel is ByRef, so setting it reaches the code that raised WorkbookBeforeClose.
    ''' </summary>
    Private Shared Sub KeepOpen(Wb As IWorkbook, ByRef Cancel As Boolean)
        Cancel = True
    End Sub

    <Fact>
    Public Sub ReadsWhetherAFontIsUnderlined()
        Dim cell As IRange = _application.Workbooks.Add().Worksheets(0).Range("A1")

        ' Underline is read as a Boolean: False on a new cell, True once it is set.
        Assert.False(cell.Font.Underline)
        cell.Font.Underline = True
        Assert.True(cell.Font.Underline)
    End Sub

    <Fact>
    Public Sub AddsADropdownControl()
        ' The control is added to the "Cell" command bar as a dropdown, and its caption reads back
        ' as it was set.
        Dim control As ICommandBarControl = _application.CommandBars("Cell").Controls.Add(MsoControlType.msoControlDropdown)
        control.Caption = "Pick"

        Assert.Equal("Pick", control.Caption)
    End Sub

End Class
