' Narrows budget records to those that match chosen dimensions, with each filter a chainable LINQ
' extension. Dimension filters compare references by internalId. A Nothing argument does not
' switch a filter off: it keeps only budgets that have no value for that dimension. Because the
' filters are lazy, each comparison runs only when the result is enumerated.
Imports Fenmetia.Insight.NetSuite.WebServices

Public Module IEnumerable_Budget

    ''' <summary>
    ''' Example: with subsidiary Nothing, only budgets without a subsidiary pass; with a subsidiary
    ''' given, only budgets whose subsidiary has that same internalId pass.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function WhereSubsidiary(source As IEnumerable(Of WebServices.Budget), subsidiary As WebServices.Subsidiary) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (subsidiary Is Nothing AndAlso b.subsidiary Is Nothing) OrElse (subsidiary IsNot Nothing AndAlso b.subsidiary IsNot Nothing AndAlso b.subsidiary.internalId = subsidiary.internalId))

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function WhereCategory(source As IEnumerable(Of WebServices.Budget), category As WebServices.BudgetCategory) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (category Is Nothing AndAlso b.category Is Nothing) OrElse (category IsNot Nothing AndAlso b.category IsNot Nothing AndAlso b.category.internalId = category.internalId))

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function WhereDepartment(source As IEnumerable(Of WebServices.Budget), department As WebServices.Department) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (department Is Nothing AndAlso b.department Is Nothing) OrElse (department IsNot Nothing AndAlso b.department IsNot Nothing AndAlso b.department.internalId = department.internalId))

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function WhereClass(source As IEnumerable(Of WebServices.Budget), classification As WebServices.Classification) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (classification Is Nothing AndAlso b.[class] Is Nothing) OrElse (classification IsNot Nothing AndAlso b.[class] IsNot Nothing AndAlso b.[class].internalId = classification.internalId))

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function WhereLocation(source As IEnumerable(Of WebServices.Budget), location As WebServices.Location) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (location Is Nothing AndAlso b.location Is Nothing) OrElse (location IsNot Nothing AndAlso b.location IsNot Nothing AndAlso b.location.internalId = location.internalId))

    End Function

    ''' <summary>
    ''' A budget passes when its customer matches the customer argument or matches the job argument,
    ''' each by the same Nothing-or-internalId rule. Both sides are evaluated because Or does not
    ''' short-circuit, and with both arguments Nothing only budgets with no customer pass.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function WhereCustomerJob(source As IEnumerable(Of WebServices.Budget), customer As WebServices.RecordRef, job As WebServices.RecordRef) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) ((customer Is Nothing AndAlso b.customer Is Nothing) OrElse (customer IsNot Nothing AndAlso b.customer IsNot Nothing AndAlso b.customer.internalId = customer.internalId)) Or
                                        ((job Is Nothing AndAlso b.customer Is Nothing) OrElse (job IsNot Nothing AndAlso b.customer IsNot Nothing AndAlso b.customer.internalId = job.internalId)))

    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function WhereItem(source As IEnumerable(Of WebServices.Budget), item As WebServices.RecordRef) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (item Is Nothing AndAlso b.item Is Nothing) OrElse (item IsNot Nothing AndAlso b.item IsNot Nothing AndAlso b.item.internalId = item.internalId))

    End Function

    ''' <summary>
    ''' Only presence is tested. With an empty collection, only budgets without a custom field list
    ''' pass; otherwise only budgets with a non-empty list pass. Count is evaluated again for every
    ''' budget.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function WhereCustomSegment(source As IEnumerable(Of WebServices.Budget), customSegmentFieldRefs As IEnumerable(Of CustomSegmentFieldRef)) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (customSegmentFieldRefs.Count = 0 AndAlso b.customFieldList Is Nothing) OrElse (customSegmentFieldRefs.Count > 0 AndAlso b.customFieldList IsNot Nothing AndAlso b.customFieldList.Length > 0))

    End Function

    ''' <summary>
    ''' A budget passes when it has no accounting book or when its book internalId converts to 1.
    ''' For example, "1" passes and "2" does not; CDbl throws InvalidCastException on a non-numeric
    ''' id.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function WherePrimaryAccountingBook(source As IEnumerable(Of WebServices.Budget)) As IEnumerable(Of WebServices.Budget)

        Return source.Where(Function(b) (b.accountingBook Is Nothing) OrElse (CDbl(b.accountingBook.internalId) = 1))

    End Function

End Module
