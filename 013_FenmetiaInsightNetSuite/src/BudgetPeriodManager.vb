Friend NotInheritable Class BudgetPeriod

  Public Sub New(periodName As String, periodId As String, yearPeriodName As String,
                 yearPeriodId As String, fiscalCalendarName As String, fiscalCalendarId As String,
                 budgetIndex As String)

    Me.PeriodName = periodName
    Me.PeriodId = periodId
    Me.YearPeriodName = yearPeriodName
    Me.YearPeriodId = yearPeriodId
    Me.FiscalCalendarName = fiscalCalendarName
    Me.FiscalCalendarId = fiscalCalendarId
    Me.BudgetIndex = budgetIndex

  End Sub

  Public Property PeriodName As String

  Public Property PeriodId As String

  Public Property YearPeriodName As String

  Public Property YearPeriodId As String

  Public Property BudgetIndex As String

  Public Property FiscalCalendarName As String

  Public Property FiscalCalendarId As String

End Class

Friend Class BudgetPeriodManager

  Private _service As INetSuiteService
  Private _budgetPeriods As New List(Of BudgetPeriod)

  Public Sub New(service As INetSuiteService)
    _service = service
  End Sub

  Public Function GetBudgetPeriods() As List(Of BudgetPeriod)

    _budgetPeriods.Clear()

    '------------------------------------------------------------------'
    ' Budget periods are returned for each month within every year.    '
    ' Budgets are usually entered on a monthly basis and not in total  '
    ' for a year. Quarters and adjustment periods are ignored and not  '
    ' used for budgets. The months in each year are ordered by the     '
    ' start date and each one gets a numeric index within its year so  '
    ' that the periods can be shown in the correct order.              '
    '------------------------------------------------------------------'

    Dim AccountingPeriodSearch = New WebServices.AccountingPeriodSearch
    Dim BasicSearch = New WebServices.AccountingPeriodSearchBasic

    BasicSearch.periodName = SuiteTalkFactory.NewSearchStringField("", WebServices.SearchStringFieldOperator.notEmpty)
    BasicSearch.isYear = SuiteTalkFactory.NewSearchBooleanField(True)

    AccountingPeriodSearch.basic = BasicSearch

    Dim response As WebServices.SearchResult = _service.Search(AccountingPeriodSearch)
    Dim collections As IEnumerable = Nothing

    If response.status.isSuccess Then
      collections = (From period As WebServices.AccountingPeriod In response.recordList Order By period.startDate Select period)
    Else
      SuiteTalkFactory.ThrowNetSuiteException(response.status.statusDetail, My.Resources.Messages.Unable_To_Retrieve_Periods)
    End If

    ' Now we take the periods whose start dates are within the start and end of each year returned above, this returns all of the months.
    ' The results are ordered and each period gets a sort index within its year,
    ' Example:            1 Jan 2019, 2 Feb 2019, ... 12 Dec 2019
    ' Loop through each year and compare to periods within the year '
    If Not collections Is Nothing Then

      Dim PeriodSearch = New WebServices.AccountingPeriodSearch
      Dim PeriodBasicSearch = New WebServices.AccountingPeriodSearchBasic

      PeriodBasicSearch.isYear = SuiteTalkFactory.NewSearchBooleanField(False)
      PeriodBasicSearch.isQuarter = SuiteTalkFactory.NewSearchBooleanField(False)
      PeriodBasicSearch.isAdjust = SuiteTalkFactory.NewSearchBooleanField(False)
      PeriodSearch.basic = PeriodBasicSearch

      Dim PeriodResponse As WebServices.SearchResult = _service.Search(PeriodSearch)

      If PeriodResponse.status.isSuccess Then
        Dim allPeriodCollections =
              From period As WebServices.AccountingPeriod In response.recordList
                Order By period.startDate
                  Select period

      Else
        SuiteTalkFactory.ThrowNetSuiteException(PeriodResponse.status.statusDetail, My.Resources.Messages.Unable_To_Retrieve_Periods)
      End If

      For Each year As WebServices.AccountingPeriod In collections

        Dim FiscalCalendarName = String.Empty
        Dim FiscalCalendarId = String.Empty

        If year.fiscalCalendar IsNot Nothing Then
          FiscalCalendarName = year.fiscalCalendar.name
          FiscalCalendarId = year.fiscalCalendar.internalId
        End If

        'get all matching periods with start and end dates'
        Dim PeriodCollections =
                  From
                      period As WebServices.AccountingPeriod In PeriodResponse.recordList
                  Where period.startDate >= year.startDate And period.startDate <= year.endDate
                  Select period Order By period.startDate

        Dim index As Int16 = 0

        For Each p In PeriodCollections
          index += 1
          _budgetPeriods.Add(New BudgetPeriod(p.periodName,
                                              CType(p.internalId, String),
                                              year.periodName,
                                              year.internalId,
                                              FiscalCalendarName,
                                              FiscalCalendarId,
                                              CStr(index)))
        Next

      Next

    End If

    Return _budgetPeriods

  End Function

End Class
