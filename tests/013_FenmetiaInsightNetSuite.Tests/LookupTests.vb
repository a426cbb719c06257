Imports Fenmetia.Insight.NetSuite

''' <summary>
''' Each test starts its own StandIn server and disposes it with Using, so lookups never share
''' server state.
''' </summary>
Public Class LookupTests

    ''' <summary>The upload engine's period lookup, after the sign-in that loads the periods.</summary>
    Private NotInheritable Class PeriodLookup
        Inherits UploadManager

        Public Sub New(service As INetSuiteService)
            MyBase.New(service, Nothing)
        End Sub

        Public Function Find(periodName As String, subsidiaryName As String) As Period
            Try
                ' Login has to come before GetPeriod, because signing in loads the periods.
                ' Finally logs out even when the lookup throws.
                Login()
                Return GetPeriod(periodName, subsidiaryName)
            Finally
                Service.Logout()
            End Try
        End Function
    End Class

    <Fact>
    Public Sub PeriodLookup_NumbersMonthsWithinTheirYearAndSkipsQuarters()
        Using standIn As New StandIn()
            ' March is month 3 of 2024. It gets PeriodId 103 and budget index 3 under the year
            ' period 100.
            Dim march = New PeriodLookup(standIn.Service()).Find("Mar 2024", "Parent Company")

            Assert.Equal("103", march.PeriodId)
            Assert.Equal("100", march.YearPeriodId)
            Assert.Equal("3", march.BudgetIndex)
            Assert.Equal("Standard Fiscal Calendar", march.FiscalCalendarName)
            ' A new PeriodLookup is built because each Find ends with a logout. The quarter name
            ' finds no period and gives Nothing.
            Assert.Null(New PeriodLookup(standIn.Service()).Find("Q1 2024", "Parent Company"))
        End Using
    End Sub

    <Fact>
    Public Sub CustomSegments_LoadsBudgetSegmentsWithTheirValues()
        Using standIn As New StandIn()
            ' Loading fills shared state on CustomSegmentManager, which the shared
            ' TryGetCustomSegment and Loaded then read.
            Call New CustomSegmentManager(standIn.Service()).LoadBudgetCustomSegments()

            Dim region As CustomSegmentInfo = Nothing
            Assert.True(CustomSegmentManager.TryGetCustomSegment("Region", region))
            Assert.Equal(CustomFieldType.Budget, region.Type)
            ' The keys are sorted so the comparison does not depend on dictionary order.
            Assert.Equal({"North", "South"}, region.CustomRecordValues.Keys.OrderBy(Function(k) k))
            Assert.True(CustomSegmentManager.Loaded)
        End Using
    End Sub

End Class
