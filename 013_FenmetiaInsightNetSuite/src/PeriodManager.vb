' Builds a list of accounting periods from NetSuite and tags each one with its fiscal year and
' fiscal calendar. GetPeriods first searches for year periods and sorts them by start date. It
' then searches once for periods that are not years, quarters or adjustments. Each of those
' periods is added under every year whose date range contains its start date, and is numbered from
' 1 within that year. The private Periods list is cleared at the start of each call and is
' returned when the call ends.
Imports Fenmetia.Insight.NetSuite.WebServices

Friend Class PeriodManager

    Private _Service As INetSuiteService
    ''' <summary>
    ''' GetPeriods returns this same instance rather than a copy, so a later call clears and refills
    ''' the list a caller already holds.
    ''' </summary>
    Private _Periods As New List(Of Period)
    ''' <summary>
    ''' The service to use during operations.
    ''' </summary>
    Public ReadOnly Property Service As INetSuiteService
        Get
            Return _Service
        End Get
    End Property
    ''' <summary>
    ''' A list of all periods.
    ''' </summary>
    Private ReadOnly Property Periods As List(Of Period)
        Get
            Return _Periods
        End Get
    End Property

    ''' <summary>
    ''' Creates a new class to manage periods.
    ''' </summary>
    ''' <param name="service">The service to use during operations.</param>
    Public Sub New(ByVal service As INetSuiteService)
        _Service = service
    End Sub

    ''' <summary>
    ''' Get all periods from the system.
    ''' </summary>
    ''' <returns>All periods in the system.</returns>
    Public Function GetPeriods() As List(Of Period)

        Periods.Clear()

        ' Define Search
        Dim BasicSearch As New AccountingPeriodSearchBasic() With {
            .periodName = NewSearchStringField("", SearchStringFieldOperator.notEmpty),
            .isYear = NewSearchBooleanField(True)
        }

        Dim Search As New AccountingPeriodSearch With {
            .basic = BasicSearch
        }

        Dim Response = Service.Search(Search)
        Dim AllPeriods As IEnumerable(Of AccountingPeriod) = Nothing
        ' If this search fails, AllPeriods stays Nothing after the failure is reported, so the
        ' lookup for the periods inside each year is skipped.
        If Response.status.isSuccess Then
            AllPeriods = (From period As WebServices.AccountingPeriod In Response.recordList
                          Order By period.startDate).Select(Function(period) period)
        Else
            ThrowNetSuiteException(Response.status.statusDetail, My.Resources.Messages.Unable_To_Retrieve_Periods)
        End If

        If AllPeriods IsNot Nothing Then
            Dim PeriodSearch As New AccountingPeriodSearch()
            Dim PeriodQueryType As New AccountingPeriodSearchBasic() With {
                .isYear = NewSearchBooleanField(False),
                .isQuarter = NewSearchBooleanField(False),
                .isAdjust = NewSearchBooleanField(False)
            }
            PeriodSearch.basic = PeriodQueryType
            Dim searchResults = Service.Search(PeriodSearch)
            If Not searchResults.status.isSuccess Then
                ThrowNetSuiteException(searchResults.status.statusDetail, My.Resources.Messages.Unable_To_Retrieve_Periods)
            End If

            For Each YearPeriod In AllPeriods
                ' A year with no fiscal calendar gives its periods an empty calendar name and id.
                Dim FiscalCalendarName As String = String.Empty
                Dim FiscalCalendarId As String = String.Empty
                If YearPeriod.fiscalCalendar IsNot Nothing Then
                    FiscalCalendarName = YearPeriod.fiscalCalendar.name
                    FiscalCalendarId = YearPeriod.fiscalCalendar.internalId
                End If
                ' Both bounds are inclusive, so a period that starts exactly on the year's end
                ' date still counts as part of that year.
                Dim PeriodsThatFallInYear = (From period As WebServices.AccountingPeriod In searchResults.recordList
                                             Where period.startDate >= YearPeriod.startDate And
                                             period.startDate <= YearPeriod.endDate).Select(Function(period) period)


                ' The counter restarts for each year. For a year made up of twelve monthly
                ' periods, the earliest gets "1" and the latest gets "12".
                Dim index As Int16 = 0
                For Each p In PeriodsThatFallInYear.OrderBy(Function(period) period.startDate)
                    index += 1
                    Periods.Add(New Period(p.periodName, p.internalId, YearPeriod.periodName, YearPeriod.internalId, FiscalCalendarName, FiscalCalendarId, CStr(index)))
                Next
            Next


        End If

        Return Periods

    End Function

End Class
