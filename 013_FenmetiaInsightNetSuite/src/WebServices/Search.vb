Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace WebServices

    ''' <summary>A search: an XxxSearch with its basic criteria, or the XxxSearchBasic itself.</summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core), XmlInclude(GetType(AccountSearch)), XmlInclude(GetType(AccountSearchBasic)), XmlInclude(GetType(ClassificationSearch)), XmlInclude(GetType(ClassificationSearchBasic)), XmlInclude(GetType(DepartmentSearch)), XmlInclude(GetType(DepartmentSearchBasic)), XmlInclude(GetType(LocationSearch)), XmlInclude(GetType(LocationSearchBasic)), XmlInclude(GetType(SubsidiarySearch)), XmlInclude(GetType(SubsidiarySearchBasic)), XmlInclude(GetType(AccountingPeriodSearch)), XmlInclude(GetType(AccountingPeriodSearchBasic)), XmlInclude(GetType(BudgetSearch)), XmlInclude(GetType(BudgetSearchBasic)), XmlInclude(GetType(CustomRecordSearch)), XmlInclude(GetType(CustomRecordSearchBasic)), XmlInclude(GetType(EmployeeSearch)), XmlInclude(GetType(EmployeeSearchBasic)), XmlInclude(GetType(ItemSearch)), XmlInclude(GetType(ItemSearchBasic)), XmlInclude(GetType(SalesTaxItemSearch)), XmlInclude(GetType(SalesTaxItemSearchBasic)), XmlInclude(GetType(TransactionSearch)), XmlInclude(GetType(TransactionSearchBasic))>
    Public MustInherit Class SearchRecord
    End Class
    ''' <summary>
    ''' AccountSearch inherits SearchRecord so a search request can carry it. XmlSerializer tags it
    ''' with an xsi:type in the accounting namespace. That works only because SearchRecord lists it
    ''' in an XmlInclude, and a new subclass needs the same entry or serializing it throws
    ''' InvalidOperationException.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class AccountSearch
        Inherits SearchRecord
        ''' <summary>
        ''' Holds every criterion for the search. If left Nothing, the element is omitted and the
        ''' request goes out with no filters at all.
        ''' </summary>
        Public Property basic As AccountSearchBasic
    End Class

    ''' <summary>
    ''' The basic class also inherits SearchRecord, so it can be sent on its own in place of its
    ''' wrapper. Its type sits in the common namespace, not in its wrapper's namespace.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class AccountSearchBasic
        Inherits SearchRecord
        ''' <summary>
        ''' Each criterion left Nothing is omitted from the XML, so only the fields a caller sets
        ''' become filters.
        ''' </summary>
        Public Property externalIdString As SearchStringField
        Public Property internalIdNumber As SearchLongField
        Public Property isInactive As SearchBooleanField
        Public Property name As SearchStringField
        Public Property number As SearchStringField
    End Class

    ''' <summary>
    ''' Same wrapper pattern as AccountSearch. The criteria class below has the same fields except
    ''' number.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class ClassificationSearch
        Inherits SearchRecord
        Public Property basic As ClassificationSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class ClassificationSearchBasic
        Inherits SearchRecord
        Public Property externalIdString As SearchStringField
        Public Property internalIdNumber As SearchLongField
        Public Property isInactive As SearchBooleanField
        Public Property name As SearchStringField
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class DepartmentSearch
        Inherits SearchRecord
        Public Property basic As DepartmentSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class DepartmentSearchBasic
        Inherits SearchRecord
        Public Property externalIdString As SearchStringField
        Public Property internalIdNumber As SearchLongField
        Public Property isInactive As SearchBooleanField
        Public Property name As SearchStringField
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class LocationSearch
        Inherits SearchRecord
        Public Property basic As LocationSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class LocationSearchBasic
        Inherits SearchRecord
        Public Property externalIdString As SearchStringField
        Public Property internalIdNumber As SearchLongField
        Public Property isInactive As SearchBooleanField
        Public Property name As SearchStringField
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class SubsidiarySearch
        Inherits SearchRecord
        Public Property basic As SubsidiarySearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class SubsidiarySearchBasic
        Inherits SearchRecord
        Public Property externalIdString As SearchStringField
        Public Property internalIdNumber As SearchLongField
        Public Property isInactive As SearchBooleanField
        Public Property name As SearchStringField
    End Class

    ''' <summary>
    ''' Unlike the other basic classes here, this one has no id fields. It filters only on period
    ''' flags and the period name.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class AccountingPeriodSearch
        Inherits SearchRecord
        Public Property basic As AccountingPeriodSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class AccountingPeriodSearchBasic
        Inherits SearchRecord
        ''' <summary>
        ''' These flags are SearchBooleanField values, so each one needs its searchValueSpecified
        ''' set to True or the flag's value is not sent.
        ''' </summary>
        Public Property isAdjust As SearchBooleanField
        Public Property isQuarter As SearchBooleanField
        Public Property isYear As SearchBooleanField
        Public Property periodName As SearchStringField
    End Class

    ''' <summary>
    ''' BudgetSearch takes the financial namespace, while the other wrappers above use the
    ''' accounting one.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Financial)>
    Public Class BudgetSearch
        Inherits SearchRecord
        Public Property basic As BudgetSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class BudgetSearchBasic
        Inherits SearchRecord
        ''' <summary>
        ''' Every budget criterion is a multi-select of record references, so budgets are matched by
        ''' reference rather than by text.
        ''' </summary>
        Public Property account As SearchMultiSelectField
        Public Property accountingBook As SearchMultiSelectField
        Public Property category As SearchMultiSelectField
        ''' <summary>
        ''' The brackets only escape the keyword, and the XML element is still named class.
        ''' </summary>
        Public Property [class] As SearchMultiSelectField
        Public Property customer As SearchMultiSelectField
        Public Property department As SearchMultiSelectField
        Public Property item As SearchMultiSelectField
        Public Property location As SearchMultiSelectField
        Public Property subsidiary As SearchMultiSelectField
        Public Property year As SearchMultiSelectField
        ''' <summary>
        ''' Serialized as a customFieldList element holding one customField element per item, in the
        ''' core namespace, each tagged with its derived xsi:type. Because IsNullable is False, a
        ''' Nothing entry is skipped rather than written as nil.
        ''' </summary>
        <XmlArrayItem("customField", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property customFieldList As SearchCustomField()
    End Class

    ''' <summary>
    ''' Custom record searches use the customization namespace for the wrapper.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Customization)>
    Public Class CustomRecordSearch
        Inherits SearchRecord
        Public Property basic As CustomRecordSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class CustomRecordSearchBasic
        Inherits SearchRecord
        Public Property externalIdString As SearchStringField
        ''' <summary>
        ''' recType is a plain RecordRef written as a nested element, not a search field, so it
        ''' carries no operator.
        ''' </summary>
        Public Property recType As RecordRef
        <XmlArrayItem("customField", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property customFieldList As SearchCustomField()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Employees)>
    Public Class EmployeeSearch
        Inherits SearchRecord
        Public Property basic As EmployeeSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class EmployeeSearchBasic
        Inherits SearchRecord
        Public Property entityId As SearchStringField
        Public Property externalIdString As SearchStringField
        Public Property internalIdNumber As SearchLongField
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class ItemSearch
        Inherits SearchRecord
        Public Property basic As ItemSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class ItemSearchBasic
        Inherits SearchRecord
        Public Property isInactive As SearchBooleanField
        Public Property itemId As SearchStringField
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class SalesTaxItemSearch
        Inherits SearchRecord
        Public Property basic As SalesTaxItemSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class SalesTaxItemSearchBasic
        Inherits SearchRecord
        Public Property itemId As SearchStringField
    End Class

    ''' <summary>
    ''' Transaction searches use the sales namespace for the wrapper.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Sales)>
    Public Class TransactionSearch
        Inherits SearchRecord
        Public Property basic As TransactionSearchBasic
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Common)>
    Public Class TransactionSearchBasic
        Inherits SearchRecord
        Public Property tranId As SearchStringField
        ''' <summary>
        ''' type holds plain strings rather than record references, and each string is written as
        ''' its own searchValue element.
        ''' </summary>
        Public Property type As SearchEnumMultiSelectField
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchStringField
        ''' <summary>
        ''' A Nothing value is left out of the XML, while an empty string is written as an empty
        ''' element.
        ''' </summary>
        Public Property searchValue As String
        <XmlAttribute()> Public Property [operator] As SearchStringFieldOperator
        ''' <summary>
        ''' XmlSerializer writes the operator attribute only when this flag is True, so setting
        ''' operator alone sends no operator.
        ''' </summary>
        <XmlIgnore()> Public Property operatorSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchLongField
        ''' <summary>
        ''' A Long can't be Nothing, so whether it is sent depends on searchValueSpecified. Setting
        ''' searchValue to 42 without setting searchValueSpecified to True sends no value at all.
        ''' </summary>
        Public Property searchValue As Long
        <XmlIgnore()> Public Property searchValueSpecified As Boolean
        <XmlAttribute()> Public Property [operator] As SearchLongFieldOperator
        <XmlIgnore()> Public Property operatorSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchBooleanField
        ''' <summary>
        ''' For example, searchValue False with searchValueSpecified True sends false, but with the
        ''' flag left False no value is written. This field has no operator.
        ''' </summary>
        Public Property searchValue As Boolean
        <XmlIgnore()> Public Property searchValueSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchMultiSelectField
        ''' <summary>
        ''' XmlElement on the array writes its items as repeated sibling searchValue elements with
        ''' no wrapper. Three RecordRefs give three searchValue elements, and Nothing or an empty
        ''' array gives none.
        ''' </summary>
        <XmlElement("searchValue")> Public Property searchValue As RecordRef()
        <XmlAttribute()> Public Property [operator] As SearchMultiSelectFieldOperator
        <XmlIgnore()> Public Property operatorSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchEnumMultiSelectField
        ''' <summary>
        ''' Flattened the same way as SearchMultiSelectField, but with strings instead of record
        ''' references.
        ''' </summary>
        <XmlElement("searchValue")> Public Property searchValue As String()
        <XmlAttribute()> Public Property [operator] As SearchEnumMultiSelectFieldOperator
        <XmlIgnore()> Public Property operatorSpecified As Boolean
    End Class

    ''' <summary>
    ''' The class is MustInherit, and its XmlInclude entries let customFieldList items be either
    ''' derived type. A third subclass needs its own entry here.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core), XmlInclude(GetType(SearchStringCustomField)), XmlInclude(GetType(SearchMultiSelectCustomField))>
    Public MustInherit Class SearchCustomField
        ''' <summary>
        ''' Both are attributes on the customField element, and either one left Nothing is omitted.
        ''' </summary>
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property scriptId As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchStringCustomField
        Inherits SearchCustomField
        ''' <summary>
        ''' Follows the same Nothing and operatorSpecified rules as SearchStringField.
        ''' </summary>
        Public Property searchValue As String
        <XmlAttribute()> Public Property [operator] As SearchStringFieldOperator
        <XmlIgnore()> Public Property operatorSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchMultiSelectCustomField
        Inherits SearchCustomField
        ''' <summary>
        ''' Its items are flattened into repeated searchValue elements, as in
        ''' SearchMultiSelectField, but each item is a ListOrRecordRef.
        ''' </summary>
        <XmlElement("searchValue")> Public Property searchValue As ListOrRecordRef()
        <XmlAttribute()> Public Property [operator] As SearchMultiSelectFieldOperator
        <XmlIgnore()> Public Property operatorSpecified As Boolean
    End Class
End Namespace
