Imports Fenmetia.Insight.NetSuite

Public Class UploadTests

    ''' <summary>
    ''' Only account, period and amount vary. The last argument, "Budget", is the key that
    ''' UploadSheetResults groups errors under.
    ''' </summary>
    Private Shared Function Budget(account As String, period As String, value As Double) As BudgetUpload
        Return New BudgetUpload("Parent Company", "Standard", period, Nothing, account, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                New CustomSegmentDefinition() {}, value, "Budget")
    End Function

    <Fact>
    Public Sub BudgetUpload_UpdatesTheExistingBudgetAndAddsANewOne()
        Using standIn As New StandIn()
            Dim manager As New BudgetUploadManager(standIn.Service(), Nothing)

            ' Account 6000 in Jan matches the seeded budget with internalId 1 and updates it.
            ' Account 4000 in Feb has no budget yet and is added.
            Dim results = manager.Upload({Budget("6000", "Jan 2024", 50), Budget("4000", "Feb 2024", 200)})

            Assert.Equal(0, results.TotalErrorCount)
            Assert.Equal(2, results.TotalSuccessCount)
            Dim budgets = standIn.Records("Budget")
            ' Two records: the seeded one updated and one new one.
            Assert.Equal(2, budgets.Count)
            Dim rent = budgets.Single(Function(b) StandIn.Field(b, "internalId") = "1")
            ' Jan is month 1, so its amount lands in periodAmount1.
            Assert.Equal("50", StandIn.Field(rent, "periodAmount1"))
            Dim sales = budgets.Single(Function(b) StandIn.RefId(b, "account") = "1")
            ' The new budget refers to year period 100. Feb is month 2, so 200 lands in
            ' periodAmount2.
            Assert.Equal("100", StandIn.RefId(sales, "year"))
            Assert.Equal("1", StandIn.RefId(sales, "category"))
            Assert.Equal("200", StandIn.Field(sales, "periodAmount2"))
        End Using
    End Sub

    <Fact>
    Public Sub BudgetUpload_UnknownAccountOrPeriod_IsReportedAndNothingIsWritten()
        Using standIn As New StandIn()
            Dim manager As New BudgetUploadManager(standIn.Service(), Nothing)

            ' Account 9999 is not in the seed, and Jan 2030 is not among the seeded periods.
            Dim results = manager.Upload({Budget("9999", "Jan 2024", 50), Budget("4000", "Jan 2030", 10)})

            Dim codes = results.UploadSheetResults("Budget").Errors.Select(Function(e) e.CodeName).ToList()
            Assert.Contains("ACCOUNT_NOT_FOUND", codes)
            Assert.Contains("PERIOD_NOT_FOUND", codes)
            ' Only the seeded budget is left, so neither failing row wrote a record.
            Assert.Equal(1, standIn.Records("Budget").Count)
        End Using
    End Sub

    <Fact>
    Public Sub BudgetUpload_RunAgainOnTheSameManager_PostsTheBudgetsThatFailedBefore()
        Using standIn As New StandIn()
            Dim manager As New BudgetUploadManager(standIn.Service(), Nothing)
            ' The first run fails on 9999 and posts 4000 in Feb, which makes 2 budget records.
            manager.Upload({Budget("9999", "Jan 2024", 50), Budget("4000", "Feb 2024", 200)})

            Dim results = manager.Upload({Budget("4000", "Feb 2024", 200)})

            Assert.Equal(1, results.TotalSuccessCount)
            ' Posting 4000 in Feb again counts one success and still leaves 2 records, so no
            ' duplicate budget is added.
            Assert.Equal(2, standIn.Records("Budget").Count)
        End Using
    End Sub

    <Fact>
    Public Sub BudgetUpload_TakesCustomerAndJobIdsFromSuiteAnalytics()
        ' The SQL is loaded before the upload. This test needs the local PostgreSQL database
        ' described by SuiteAnalytics.ConnectionString.
        SuiteAnalytics.Load()
        Using standIn As New StandIn()
            ' One budget names a customer and the other a job ("customer : job"), each in its own
            ' constructor slot.
            Dim forCustomer As New BudgetUpload("Parent Company", "Standard", "Jan 2024", Nothing, "4000", Nothing, Nothing, "Acme Ltd", Nothing, Nothing, Nothing, New CustomSegmentDefinition() {}, 10, "Budget")
            Dim forJob As New BudgetUpload("Parent Company", "Standard", "Jan 2024", Nothing, "4000", Nothing, Nothing, Nothing, Nothing, "Acme Ltd : Website", Nothing, New CustomSegmentDefinition() {}, 20, "Budget")

            ' This manager gets the connection string, which is how the name-to-id lookups in this
            ' test reach the SuiteAnalytics database.
            Dim results = New BudgetUploadManager(standIn.Service(), SuiteAnalytics.ConnectionString).Upload({forCustomer, forJob})

            Assert.Equal(0, results.TotalErrorCount)
            ' Both budgets come back with a customer reference: 501 and 502.
            Dim customers = standIn.Records("Budget").Select(Function(b) StandIn.RefId(b, "customer")).Where(Function(id) id IsNot Nothing)
            Assert.Equal({"501", "502"}, customers.OrderBy(Function(id) id))
        End Using
    End Sub

    Private Shared Function Journal(sheet As String, entryNo As String, debit As Double, credit As Double) As JournalHeader
        ' The entry is dated the last day of March and posted to Mar 2024.
        Dim header As New JournalHeader With {.ContextName = sheet, .EntryNo = entryNo, .Subsidiary = "Parent Company", .Period = "Mar 2024",
                                              .TransactionDate = New Date(2024, 3, 31), .Memo = "Accrual"}
        ' The lines are only handed the header, and the header alone is returned. The tests read
        ' both lines back from the posted entry.
        Dim debitLine As New JournalLine(header) With {.Account = "6000", .Debit = debit, .Department = "Sales"}
        ' The credit account is given as "Bank" rather than as a code.
        Dim creditLine As New JournalLine(header) With {.Account = "Bank", .Credit = credit}
        Return header
    End Function

    <Fact>
    Public Sub JournalUpload_PostsABalancedEntryAndRefusesAnUnbalancedOne()
        Using standIn As New StandIn()
            Dim manager As New JournalUploadManager(standIn.Service(), Nothing)

            ' 75 against 75 balances. 75 against 70 is off by 5 and is refused.
            Dim results = manager.Upload({Journal("Balanced", "JE-100", 75, 75), Journal("Unbalanced", "JE-101", 75, 70)})

            Assert.Equal(1, results.TotalSuccessCount)
            Assert.Equal("JOURNAL_LINES_DO_NOT_BALANCE", results.UploadSheetResults("Unbalanced").Errors.Single().CodeName)
            Dim entry = standIn.Records("JournalEntry").Single()
            Assert.Equal("JE-100", StandIn.Field(entry, "tranId"))
            ' Mar 2024 resolves to period 103, the same id that LookupTests checks.
            Assert.Equal("103", StandIn.RefId(entry, "postingPeriod"))
            Dim lines = entry.Descendants().Where(Function(e) e.Name.LocalName = "line").ToList()
            ' The lines keep their order, debit then credit: 6000 maps to account 2 and Bank to
            ' account 3.
            Assert.Equal({"2", "3"}, lines.Select(Function(l) StandIn.RefId(l, "account")))
            ' Department "Sales" on the debit line resolves to 1.
            Assert.Equal("1", StandIn.RefId(lines(0), "department"))
        End Using
    End Sub

    <Fact>
    Public Sub JournalUpload_SameEntryNumberUpdatesThePostedEntry()
        Using standIn As New StandIn()
            ' Each upload gets its own manager. Both use entry number JE-200.
            Call New JournalUploadManager(standIn.Service(), Nothing).Upload({Journal("Sheet", "JE-200", 10, 10)})

            Dim results = New JournalUploadManager(standIn.Service(), Nothing).Upload({Journal("Sheet", "JE-200", 25, 25)})

            Assert.Equal(0, results.TotalErrorCount)
            Dim entry = standIn.Records("JournalEntry").Single()
            ' The single entry now carries the second upload's debit of 25.
            Assert.Equal("25", entry.Descendants().First(Function(e) e.Name.LocalName = "debit").Value)
        End Using
    End Sub

End Class
