' Declares one worksheet range per budget dimension plus custom segment ranges, filled per
' worksheet through IBudgetImportNameManager.LoadBudgetRanges.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Friend Interface IBudgetRanges

    Property Accounts As IRange
    Property Categories As IRange
    Property Classes As IRange
    Property Customers As IRange
    Property Departments As IRange
    Property Locations As IRange
    Property Jobs As IRange
    Property Items As IRange
    Property Periods As IRange
    Property Subsidiaries As IRange

    Property CustomSegments As IEnumerable(Of CustomSegmentRange)

End Interface
