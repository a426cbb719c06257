''' <summary>
''' Holds one accounting period's names and identifiers together with its year period, fiscal
''' calendar and budget index, all as strings set once by the constructor. In the journal upload
''' only PeriodId is read, and FillJournalEntry turns it into the posting-period reference.
''' </summary>
Public NotInheritable Class Period
    Public Property PeriodName As String
    Public Property PeriodId As String
    Public Property YearPeriodName As String
    Public Property YearPeriodId As String
    Public Property BudgetIndex As String
    Public Property FiscalCalendarName As String
    Public Property FiscalCalendarId As String

    Public Sub New(periodName As String, periodId As String, yearPeriodName As String, yearPeriodId As String, fiscalCalendarName As String, fiscalCalendarId As String, budgetIndex As String)
        Me.PeriodName = periodName
        Me.PeriodId = periodId
        Me.YearPeriodName = yearPeriodName
        Me.YearPeriodId = yearPeriodId
        Me.FiscalCalendarName = fiscalCalendarName
        Me.FiscalCalendarId = fiscalCalendarId
        Me.BudgetIndex = budgetIndex
    End Sub
End Class
