''' <summary>
''' Object settings kept in Excel names, written and read through the Excel provider.
''' </summary>
<Collection("Insight")>
Public Class NameManagerTests

    ''' <summary>
    ''' A fresh workbook per test keeps the names one test writes away from the others.
    ''' </summary>
    Private ReadOnly _workbook As IWorkbook

    Public Sub New()
        _workbook = TestSetup.Application.Workbooks.Add()
    End Sub

    <Fact>
    Public Sub LongString_IsSplitOverNames_AndReadBackWhole()
        ' Sixty items of 8 characters each ("item 00;") give 480 characters. That is too long for
        ' one name, so a second part name must exist.
        Dim text = String.Concat(Enumerable.Range(0, 60).Select(Function(i) $"item {i:00};"))

        NameManager.SaveLongString("xdifLongText", text, False, _workbook)

        Assert.NotNull(_workbook.Names("xdifLongText_strPart02"))
        Assert.Equal(text, NameManager.GetLongString("xdifLongText", _workbook.Names))
    End Sub

    <Fact>
    Public Sub LongString_WrittenShorter_DropsTheOldParts()
        ' Saving "short" over 600 characters must delete the extra part names left by the longer
        ' text.
        NameManager.SaveLongString("xdifShrinking", New String("a"c, 600), False, _workbook)
        NameManager.SaveLongString("xdifShrinking", "short", False, _workbook)

        Assert.Null(_workbook.Names("xdifShrinking_strPart02"))
        Assert.Equal("short", NameManager.GetLongString("xdifShrinking", _workbook.Names))
    End Sub

    <Fact>
    Public Sub SheetLongString_OfExactlyTwoParts_WritesNoEmptyThirdPart()
        Dim sheet = _workbook.Worksheets(0)
        ' 504 characters fill exactly two parts. A third, empty part must not be written.
        Dim text = New String("a"c, 504)
        ' A sheet-level manager for one object id. Using disposes it at the end of the block.
        Using manager As New NameManager("638000000000000025", sheet)
            manager.SaveLongString("xdifExact", text, False)

            Assert.Null(sheet.Names("xdifExact_strPart03"))
            Assert.Equal(text, manager.GetLongString("xdifExact"))
        End Using
    End Sub

    <Fact>
    Public Sub SavingTheFiltersOfObject4_OrDeletingIt_KeepsTheNamesOfObject42()
        Dim sheet = _workbook.Worksheets(0)
        ' Object 42's names begin with "xdif4", the same start as object 4's names. Matching on
        ' that start alone would also catch them.
        sheet.Names.Add("xdif42_FilterColumnNameItem01", "name", False)
        _workbook.Names.Add("xdif42_ObjectType", "List", False)
        Using manager As New NameManager("4", sheet)
            ' An empty filter list is saved for object 4, then all of object 4's names are
            ' deleted.
            manager.SaveFilterItems(New FilterItem() {})
            manager.DeleteObjectNames()
        End Using

        Assert.NotNull(sheet.Names("xdif42_FilterColumnNameItem01"))
        Assert.NotNull(_workbook.Names("xdif42_ObjectType"))
    End Sub

End Class
