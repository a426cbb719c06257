Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace WebServices

    ''' <summary>Base of every record the service reads and writes; each kind keeps its own internalId.</summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core), XmlInclude(GetType(Account)), XmlInclude(GetType(AccountingPeriod)), XmlInclude(GetType(Budget)), XmlInclude(GetType(BudgetCategory)), XmlInclude(GetType(Classification)), XmlInclude(GetType(Department)), XmlInclude(GetType(Location)), XmlInclude(GetType(SalesTaxItem)), XmlInclude(GetType(TaxAcct)), XmlInclude(GetType(Subsidiary)), XmlInclude(GetType(Employee)), XmlInclude(GetType(CustomRecord)), XmlInclude(GetType(CustomRecordType)), XmlInclude(GetType(OtherCustomField)), XmlInclude(GetType(TransactionBodyCustomField)), XmlInclude(GetType(TransactionColumnCustomField)), XmlInclude(GetType(JournalEntry))>
    Public MustInherit Class Record
    End Class
    ''' <summary>
    ''' Each record class keeps internalId and externalId as XML attributes and the rest as child
    ''' elements, under the namespace in its XmlType. That namespace and the class name form the
    ''' xsi:type the service reads, so Account goes out as Account in Accounting, and renaming a
    ''' class changes its type on the wire.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class Account
        Inherits Record
        ''' <summary>
        ''' Both ids are strings, so an id left Nothing writes no attribute at all.
        ''' </summary>
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        ''' <summary>
        ''' A string element left Nothing is likewise omitted, so a record built for sending carries
        ''' only the fields that were assigned.
        ''' </summary>
        Public Property acctNumber As String
        Public Property acctName As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class AccountingPeriod
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property periodName As String
        ''' <summary>
        ''' A RecordRef left Nothing is omitted, and an assigned one is written with its own
        ''' internalId and, when typeSpecified is True, its type.
        ''' </summary>
        Public Property fiscalCalendar As RecordRef
        ''' <summary>
        ''' These Dates have no Specified pair, so both are always written, and a period built for
        ''' sending carries the Date default unless both are assigned.
        ''' </summary>
        Public Property startDate As Date
        Public Property endDate As Date
    End Class

    ''' <summary>
    ''' Budget sits in the Financial namespace, unlike the Accounting records around it, and that
    ''' namespace is part of its xsi:type.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Financial)>
    Public Class Budget
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        ''' <summary>
        ''' Each reference from account to accountingBook is omitted when left Nothing, so only the
        ''' dimensions that are set reach the message.
        ''' </summary>
        Public Property account As RecordRef
        Public Property subsidiary As RecordRef
        Public Property category As RecordRef
        Public Property year As RecordRef
        Public Property department As RecordRef
        ''' <summary>
        ''' The brackets escape the keyword, and the element written is class.
        ''' </summary>
        Public Property [class] As RecordRef
        Public Property location As RecordRef
        Public Property customer As RecordRef
        Public Property item As RecordRef
        Public Property accountingBook As RecordRef
        ''' <summary>
        ''' A Double is a value type, so the serializer writes amount only when amountSpecified is
        ''' True. An amount of 1200 with the flag False sends nothing; setting the flag sends 1200.
        ''' After a read, the flag is True only where the reply held the element.
        ''' </summary>
        Public Property amount As Double
        <XmlIgnore()> Public Property amountSpecified As Boolean
        ''' <summary>
        ''' periodAmount1 to periodAmount24 follow the same pairing. A value of 100 in periodAmount3
        ''' reaches the message only with periodAmount3Specified True, and a period whose flag stays
        ''' False is not sent at all, rather than sent as 0.
        ''' </summary>
        Public Property periodAmount1 As Double
        <XmlIgnore()> Public Property periodAmount1Specified As Boolean
        Public Property periodAmount2 As Double
        <XmlIgnore()> Public Property periodAmount2Specified As Boolean
        Public Property periodAmount3 As Double
        <XmlIgnore()> Public Property periodAmount3Specified As Boolean
        Public Property periodAmount4 As Double
        <XmlIgnore()> Public Property periodAmount4Specified As Boolean
        Public Property periodAmount5 As Double
        <XmlIgnore()> Public Property periodAmount5Specified As Boolean
        Public Property periodAmount6 As Double
        <XmlIgnore()> Public Property periodAmount6Specified As Boolean
        Public Property periodAmount7 As Double
        <XmlIgnore()> Public Property periodAmount7Specified As Boolean
        Public Property periodAmount8 As Double
        <XmlIgnore()> Public Property periodAmount8Specified As Boolean
        Public Property periodAmount9 As Double
        <XmlIgnore()> Public Property periodAmount9Specified As Boolean
        Public Property periodAmount10 As Double
        <XmlIgnore()> Public Property periodAmount10Specified As Boolean
        Public Property periodAmount11 As Double
        <XmlIgnore()> Public Property periodAmount11Specified As Boolean
        Public Property periodAmount12 As Double
        <XmlIgnore()> Public Property periodAmount12Specified As Boolean
        Public Property periodAmount13 As Double
        <XmlIgnore()> Public Property periodAmount13Specified As Boolean
        Public Property periodAmount14 As Double
        <XmlIgnore()> Public Property periodAmount14Specified As Boolean
        Public Property periodAmount15 As Double
        <XmlIgnore()> Public Property periodAmount15Specified As Boolean
        Public Property periodAmount16 As Double
        <XmlIgnore()> Public Property periodAmount16Specified As Boolean
        Public Property periodAmount17 As Double
        <XmlIgnore()> Public Property periodAmount17Specified As Boolean
        Public Property periodAmount18 As Double
        <XmlIgnore()> Public Property periodAmount18Specified As Boolean
        Public Property periodAmount19 As Double
        <XmlIgnore()> Public Property periodAmount19Specified As Boolean
        Public Property periodAmount20 As Double
        <XmlIgnore()> Public Property periodAmount20Specified As Boolean
        Public Property periodAmount21 As Double
        <XmlIgnore()> Public Property periodAmount21Specified As Boolean
        Public Property periodAmount22 As Double
        <XmlIgnore()> Public Property periodAmount22Specified As Boolean
        Public Property periodAmount23 As Double
        <XmlIgnore()> Public Property periodAmount23Specified As Boolean
        Public Property periodAmount24 As Double
        <XmlIgnore()> Public Property periodAmount24Specified As Boolean
        ''' <summary>
        ''' The customFieldList element is in the record's own namespace, but its customField items
        ''' are in Core, each tagged by xsi:type as a select, string or date field.
        ''' </summary>
        <XmlArrayItem("customField", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property customFieldList As CustomFieldRef()
        ''' <summary>
        ''' Both the list element and its name items are in Core, and each string becomes one name
        ''' element. A Nothing array writes no nullFieldList element.
        ''' </summary>
        <XmlArray([Namespace]:=XmlNamespaces.Core), XmlArrayItem("name", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property nullFieldList As String()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class BudgetCategory
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property name As String
        ''' <summary>
        ''' isInactive is a Boolean with no Specified flag, so it is always written. A category sent
        ''' without setting it goes out with isInactive false.
        ''' </summary>
        Public Property isInactive As Boolean
    End Class

    ''' <summary>
    ''' Classification, Department, Location, SalesTaxItem and TaxAcct share one shape, two id
    ''' attributes and a name element, so on the wire only their xsi:type tells them apart.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class Classification
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property name As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class Department
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property name As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class Location
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property name As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class SalesTaxItem
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property name As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class TaxAcct
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property name As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Accounting)>
    Public Class Subsidiary
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property name As String
        ''' <summary>
        ''' Subsidiary adds a fiscalCalendar reference to that shape, and like the other references
        ''' it is omitted when Nothing.
        ''' </summary>
        Public Property fiscalCalendar As RecordRef
    End Class

    ''' <summary>
    ''' Employee is the only record in the Employees namespace, and entityId is its one element.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Employees)>
    Public Class Employee
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property entityId As String
    End Class

    ''' <summary>
    ''' The customFieldList and nullFieldList here use the same layout as Budget's: the list in this
    ''' record's namespace, the items in Core.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Customization)>
    Public Class CustomRecord
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property customRecordId As String
        Public Property name As String
        ''' <summary>
        ''' recType and parent are references, each omitted when left Nothing.
        ''' </summary>
        Public Property recType As RecordRef
        Public Property parent As RecordRef
        <XmlArrayItem("customField", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property customFieldList As CustomFieldRef()
        <XmlArray([Namespace]:=XmlNamespaces.Core), XmlArrayItem("name", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property nullFieldList As String()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Customization)>
    Public Class CustomRecordType
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property recordName As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Customization)>
    Public Class OtherCustomField
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        ''' <summary>
        ''' Unlike the shared ids, scriptId is a third attribute on each of the three custom-field
        ''' records.
        ''' </summary>
        <XmlAttribute()> Public Property scriptId As String
        Public Property label As String
        Public Property description As String
        ''' <summary>
        ''' fieldType has no Specified flag, so it is always written. Left unset, it goes out as
        ''' _freeFormText, the enum's first member.
        ''' </summary>
        Public Property fieldType As CustomizationFieldType
        Public Property selectRecordType As RecordRef
        Public Property customSegment As RecordRef
        Public Property recType As RecordRef
    End Class

    ''' <summary>
    ''' This record has the same members as OtherCustomField, except that bodyJournal takes the
    ''' place of recType.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Customization)>
    Public Class TransactionBodyCustomField
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        <XmlAttribute()> Public Property scriptId As String
        Public Property label As String
        Public Property description As String
        Public Property fieldType As CustomizationFieldType
        Public Property selectRecordType As RecordRef
        Public Property customSegment As RecordRef
        ''' <summary>
        ''' bodyJournal is a Boolean with no Specified flag, so it is always sent, as false when
        ''' unset. The same holds for colJournal below.
        ''' </summary>
        Public Property bodyJournal As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Customization)>
    Public Class TransactionColumnCustomField
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        <XmlAttribute()> Public Property scriptId As String
        Public Property label As String
        Public Property description As String
        Public Property fieldType As CustomizationFieldType
        Public Property selectRecordType As RecordRef
        Public Property customSegment As RecordRef
        Public Property colJournal As Boolean
    End Class

    ''' <summary>
    ''' JournalEntry is the one record in the General namespace, and its lines are General-namespace
    ''' types too.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.General)>
    Public Class JournalEntry
        Inherits Record
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property externalId As String
        Public Property customForm As RecordRef
        Public Property tranId As String
        Public Property subsidiary As RecordRef
        Public Property postingPeriod As RecordRef
        ''' <summary>
        ''' tranDate and reversalDate are sent only when their Specified flags are True. Unlike
        ''' AccountingPeriod's dates, an unset date here stays out of the message.
        ''' </summary>
        Public Property tranDate As Date
        <XmlIgnore()> Public Property tranDateSpecified As Boolean
        Public Property reversalDate As Date
        <XmlIgnore()> Public Property reversalDateSpecified As Boolean
        ''' <summary>
        ''' Because of its Specified pair, reversalDefer is sent only when reversalDeferSpecified is
        ''' True, unlike isInactive, which always goes out.
        ''' </summary>
        Public Property reversalDefer As Boolean
        <XmlIgnore()> Public Property reversalDeferSpecified As Boolean
        Public Property memo As String
        ''' <summary>
        ''' JournalEntryLineList is the wrapper that produces a lineList element holding the line
        ''' elements.
        ''' </summary>
        Public Property lineList As JournalEntryLineList
        <XmlArrayItem("customField", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property customFieldList As CustomFieldRef()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.General)>
    Public Class JournalEntryLineList
        ''' <summary>
        ''' XmlElement("line") repeats line elements directly under lineList, so an array of two
        ''' lines gives two line elements.
        ''' </summary>
        <XmlElement("line")> Public Property line As JournalEntryLine()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.General)>
    Public Class JournalEntryLine
        Public Property account As RecordRef
        ''' <summary>
        ''' A line with debit 250, debitSpecified True and creditSpecified False writes only a debit
        ''' element of 250. credit stays out rather than going as 0.
        ''' </summary>
        Public Property debit As Double
        <XmlIgnore()> Public Property debitSpecified As Boolean
        Public Property credit As Double
        <XmlIgnore()> Public Property creditSpecified As Boolean
        ''' <summary>
        ''' tax1Amt uses the same pairing and is sent only when tax1AmtSpecified is True. taxCode
        ''' and tax1Acct are references, omitted when Nothing.
        ''' </summary>
        Public Property tax1Amt As Double
        <XmlIgnore()> Public Property tax1AmtSpecified As Boolean
        Public Property taxCode As RecordRef
        Public Property tax1Acct As RecordRef
        Public Property memo As String
        Public Property entity As RecordRef
        Public Property department As RecordRef
        Public Property [class] As RecordRef
        Public Property location As RecordRef
        ''' <summary>
        ''' Each line's startDate and endDate are sent only when their Specified flags are True.
        ''' </summary>
        Public Property startDate As Date
        <XmlIgnore()> Public Property startDateSpecified As Boolean
        Public Property endDate As Date
        <XmlIgnore()> Public Property endDateSpecified As Boolean
        ''' <summary>
        ''' Each line can carry its own customFieldList, with customField items in Core tagged by
        ''' xsi:type, as on the entry itself.
        ''' </summary>
        <XmlArrayItem("customField", [Namespace]:=XmlNamespaces.Core, IsNullable:=False)> Public Property customFieldList As CustomFieldRef()
    End Class
End Namespace
