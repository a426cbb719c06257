Imports System.ComponentModel
Imports System.Windows.Forms
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Journal Mappings and Post To NetSuite, as their controllers run them: mappings are added
''' (a journal over cells, its lines over a table), renamed and given cells in the property grid's
''' way, saved as the workbook's names and read back; posting converts the mapped sheets to
''' journals, uploads them and writes the summary sheet.
''' </summary>
Public Class JournalTests

    ''' <summary>
    ''' Header values sit in column B beside their labels in A, and lines sit in D1:G3; column C
    ''' stays empty because Host.Sheet skips Nothing cells. The two lines balance: row 2 debits 75
    ''' and row 3 credits 75.
    ''' </summary>
    Private Shared Function JournalSheet(host As Host) As IWorksheet
        Dim sheet = host.Sheet("Journal",
                               {"Entry", "JE-300", Nothing, "Account", "Department", "Debit", "Credit"},
                               {"Period", "Mar 2024", Nothing, "6000", "Sales", 75, 0},
                               {"Date", New Date(2024, 3, 31), Nothing, "Bank", Nothing, 0, 75},
                               {"Memo", "Accrual"})
        ' With xlYes, row 1 becomes the table's header row, so its columns are Account,
        ' Department, Debit and Credit, which MapJournal maps by header text. The tests expect the
        ' table name "Lines", both as TableName and in the converter's error message.
        sheet.ListObjects.Add(xlListObjectSourceType.xlSrcRange, sheet.Range("D1:G3"), False, xlYesNoGuess.xlYes).Name = "Lines"
        Return sheet
    End Function

    ''' <summary>
    ''' The repository stores mappings in the host's workbook, so a fresh service built later reads
    ''' back what an earlier one saved.
    ''' </summary>
    Private Shared Function MappingService(host As Host) As SheetMappingService
        Return New SheetMappingService(New ExcelSheetMappingRespository(host.Workbook),
                                       New MappingTypeService(New MappingTypeRepository(), New CustomSegmentRepository(host.Service())))
    End Function

    ''' <summary>The grid's edit of one mapped column (SheetMappingPropertyDescriptor).</summary>
    Private Shared Sub Map(mapping As SheetMapping, column As String, value As String)
        ' The value is set through the mapping's custom property descriptor, looked up by column
        ' name. Cell mappings take an absolute address such as $B$1, and table mappings take a
        ' header such as Debit.
        DirectCast(mapping, ICustomTypeDescriptor).GetProperties(Nothing)(column).SetValue(mapping, value)
    End Sub

    ''' <summary>
    ''' What SheetMappingController does on Add (journal, then its lines: the table, or one line
    ''' per row over cells), rename and close.
    ''' </summary>
    Private Shared Sub MapJournal(host As Host, Optional linesOverCells As Boolean = False)
        Dim sheet = JournalSheet(host)
        Dim service = MappingService(host)
        Dim types = New MappingTypeService(New MappingTypeRepository(), New CustomSegmentRepository(host.Service())).GetAll()
        ' The model starts from the mappings already saved for the sheet, so Save at the end
        ' writes those again together with the new ones.
        Dim model As New SheetMappingViewModel(sheet.Name) With {.AllMappingTypes = types, .SheetMappings = service.GetSheetMappings(sheet.Name).ToList()}
        ' Single throws unless exactly one root mapping type exists. The journal is created as
        ' "Journal" and then renamed, and the read-back test checks for the new name, "Accruals".
        Dim journal As New SheetMapping(model.RootMappingTypes.Single()) With {.Name = "Journal", .SheetName = sheet.Name, .Order = 1}
        model.SheetMappings.Add(journal)
        journal.Name = "Accruals"
        Map(journal, "entryno", "$B$1") : Map(journal, "period", "$B$2") : Map(journal, "transactiondate", "$B$3") : Map(journal, "memo", "$B$4")
        If linesOverCells Then
            For Each row In {2, 3}
                Dim line As New SheetMapping(types.Single(Function(t) t.Name = "journalline"), journal.Id) With {.Name = "Line " & row, .SheetName = sheet.Name, .Order = row}
                model.SheetMappings.Add(line)
                Map(line, "account", "$D$" & row) : Map(line, "department", "$E$" & row) : Map(line, "debit", "$F$" & row) : Map(line, "credit", "$G$" & row)
            Next
        Else
            ' First() takes the sheet's only table, "Lines". ParentId makes the table mapping the
            ' journal's child, which is how the read-back test finds it.
            Dim lines As New TableSheetMapping(New ExcelTableService(sheet).GetTables().First(), types.Single(Function(t) t.Name = "journallinetable")) With {
                .Name = "Journal Lines", .SheetName = sheet.Name, .Order = 2, .ParentId = journal.Id}
            model.SheetMappings.Add(lines)
            Map(lines, "account", "Account") : Map(lines, "department", "Department") : Map(lines, "debit", "Debit") : Map(lines, "credit", "Credit")
        End If
        service.Save(model.SheetMappings, sheet.Name)
    End Sub

    <Fact>
    Public Sub JournalMappings_AreSavedAsWorkbookNames_AndReadBack()
        Using host As New Host()
            MapJournal(host)

            Dim mappings = MappingService(host).GetSheetMappings("Journal")

            ' The root is the only mapping whose ParentId is Guid.Empty.
            Dim journal = mappings.Single(Function(m) m.ParentId = Guid.Empty)
            Assert.Equal("Accruals", journal.Name)
            Assert.Equal("$B$1", journal.ColumnMappings("entryno"))
            ' The child must come back as a TableSheetMapping, not a plain SheetMapping, so the
            ' saved names keep the table it is bound to.
            Dim lines = Assert.IsType(Of TableSheetMapping)(mappings.Single(Function(m) m.ParentId = journal.Id))
            Assert.Equal("Lines", lines.TableName)
            Assert.Equal("Debit", lines.ColumnMappings("debit"))
        End Using
    End Sub

    <Fact>
    Public Sub JournalMappings_PressedOnTheRibbon_ShowsTheSheetsMappings_AndClosesSavingThem()
        Using host As New Host(Host.ConfiguredPort)
            MapJournal(host)

            ' Start loads the connection and the ribbon, then tests and activates them. Without
            ' this, Press would fail its getEnabled assertion.
            RibbonHost.Press(RibbonHost.Start(), "JournalMappings")

            Dim form = Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text = "Journal Mappings - Journal")
            ' The tree is looked for exactly two levels below the form's first control, so moving
            ' it elsewhere in the layout breaks this lookup.
            Dim tree = form.Controls(0).Controls.Cast(Of Control).SelectMany(Function(c) c.Controls.Cast(Of Control)).OfType(Of TreeView).Single()
            Assert.Equal("Accruals", tree.Nodes.Cast(Of TreeNode).Single().Text)
            Assert.Equal("Journal Lines", tree.Nodes(0).Nodes.Cast(Of TreeNode).Single().Text)
            form.Close()
            Assert.True(form.IsDisposed)
            ' Two mappings remain after closing: the journal and its table of lines.
            Assert.Equal(2, MappingService(host).GetSheetMappings("Journal").Count())
        End Using
    End Sub

    ''' <summary>
    ''' Table lines and per-row cell lines must produce the same posted entry.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PostToNetSuite_PostsTheMappedJournal_AndWritesTheSummary(linesOverCells As Boolean)
        Using host As New Host()
            MapJournal(host, linesOverCells)

            ' SheetMappingUploadController: the mappings of the chosen sheet, converted and posted.
            Dim journals = New SheetMappingConverter(host.Application).ConvertToEntities(Of JournalHeader)(MappingService(host).GetBySheetName("Journal"))
            Dim results = New JournalUploadManager(host.Service(), Nothing, Nothing).Upload(journals)
            UploadSummarySheet.NewJournalPostingSummarySheet(host.Application, results, host.Credential(), Date.Now).Create()

            Assert.Equal(0, results.TotalErrorCount)
            Dim entry = host.Records("JournalEntry").Single()
            Assert.Equal({"JE-300", "Accrual"}, {Host.Field(entry, "tranId"), Host.Field(entry, "memo")})
            ' The posting period is sent as a reference by internal id, not as the text "Mar
            ' 2024".
            Assert.Equal("103", Host.RefId(entry, "postingPeriod"))
            Dim entryLines = entry.Descendants().Where(Function(e) e.Name.LocalName = "line").ToList()
            ' Lines are posted in sheet-row order: row 2's account first, then row 3's.
            Assert.Equal({"2", "3"}, entryLines.Select(Function(l) Host.RefId(l, "account")))
            Assert.Equal("Journal Summary", host.Application.ActiveSheet.Name)
        End Using
    End Sub

    <Fact>
    Public Sub PostToNetSuite_MappingToAMissingTableColumn_IsRefused()
        Using host As New Host()
            MapJournal(host)
            Dim service = MappingService(host)
            Dim mappings = service.GetSheetMappings("Journal").ToList()
            ' "Narrative" is not a header in the Lines table. Saving it succeeds, and the refusal
            ' only comes at conversion.
            Map(mappings.OfType(Of TableSheetMapping).Single(), "memo", "Narrative")
            service.Save(mappings, "Journal")

            Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() Call New SheetMappingConverter(host.Application).ConvertToEntities(Of JournalHeader)(service.GetBySheetName("Journal")))

            ' StartsWith is used so that any text after the column and table names does not
            ' matter.
            Assert.StartsWith("Column 'Narrative' does not exist in table 'Lines'.", refused.Message)
        End Using
    End Sub

End Class
