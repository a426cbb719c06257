Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The ranges of one sheet's budget upload settings (BudgetImportNameManager.LoadBudgetRanges
''' fills it); disposing it releases them.
''' </summary>
Friend NotInheritable Class BudgetRanges
    Implements IBudgetRanges, IDisposable

    ''' <summary>
    ''' Each standard segment's range stays Nothing until it is set, and Dispose releases every one
    ''' that is set.
    ''' </summary>
    Public Property Accounts As IRange Implements IBudgetRanges.Accounts
    Public Property Categories As IRange Implements IBudgetRanges.Categories
    Public Property Classes As IRange Implements IBudgetRanges.Classes
    Public Property Customers As IRange Implements IBudgetRanges.Customers
    Public Property Departments As IRange Implements IBudgetRanges.Departments
    Public Property Locations As IRange Implements IBudgetRanges.Locations
    Public Property Jobs As IRange Implements IBudgetRanges.Jobs
    Public Property Items As IRange Implements IBudgetRanges.Items
    Public Property Periods As IRange Implements IBudgetRanges.Periods
    Public Property Subsidiaries As IRange Implements IBudgetRanges.Subsidiaries
    ''' <summary>
    ''' Starts as an empty list, so an instance with no custom segments disposes only the ten
    ''' standard ranges.
    ''' </summary>
    Public Property CustomSegments As IEnumerable(Of CustomSegmentRange) = New List(Of CustomSegmentRange) Implements IBudgetRanges.CustomSegments

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Builds one sequence from the ten standard ranges followed by each custom segment's
        ' Range; any range left unset is Nothing, and the check below skips it, so an instance
        ' filled only in part can still be disposed.
        For Each range In {Accounts, Categories, Classes, Customers, Departments, Locations, Jobs, Items, Periods, Subsidiaries}.Concat(CustomSegments.Select(Function(c) c.Range))
            If range IsNot Nothing Then range.Dispose()
        Next
    End Sub

End Class
