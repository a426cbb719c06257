' JournalHeader and JournalLine hold a journal entry as two Entity subclasses whose typed
' properties read and write values through GetPropertyValue and SetPropertyValue under fixed
' lowercase keys. A header keeps its lines in the Lines list, and creating a JournalLine with a
' parent appends it to that list, so the link is made at construction. Most reference fields come
' as a pair: a string under one key and a NetSuiteReferenceType under the same key plus "type".
' Both classes expose CustomSegments by filtering the inherited Properties values for
' CustomSegmentDefinition instances.
Imports System.Collections.Generic

Partial Public NotInheritable Class JournalHeader
    Inherits Entity

    Public Const EntityLogicalName As String = "journalheader"

    Sub New()
        ' Passing EntityLogicalName to the Entity constructor gives every header the name
        ' "journalheader".
        MyBase.New(EntityLogicalName)
    End Sub

    Public Property Approved As Boolean
        Get
            ' The key "approved" must match the one used by the setter, because both sides go
            ' through the shared property store by name.
            Return GetPropertyValue(Of Boolean)("approved")
        End Get
        Set(value As Boolean)
            SetPropertyValue("approved", value)
        End Set
    End Property

    Public Property CustomForm As String
        Get
            Return GetPropertyValue(Of String)("customform")
        End Get
        Set(value As String)
            SetPropertyValue("customform", value)
        End Set
    End Property

    Public Property Subsidiary As String
        Get
            Return GetPropertyValue(Of String)("subsidiary")
        End Get
        Set(value As String)
            SetPropertyValue("subsidiary", value)
        End Set
    End Property

    ''' <summary>
    ''' This pairs with Subsidiary: the string under "subsidiary" holds the reference value, and
    ''' "subsidiarytype" records which kind of NetSuiteReferenceType that value is.
    ''' </summary>
    Public Property SubsidiaryType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("subsidiarytype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("subsidiarytype", value)
        End Set
    End Property

    Public Property EntryNo As String
        Get
            Return GetPropertyValue(Of String)("entryno")
        End Get
        Set(value As String)
            SetPropertyValue("entryno", value)
        End Set
    End Property


    ''' <summary>
    ''' Currency and ExchangeRate are auto-properties with their own backing fields rather than
    ''' SetPropertyValue calls, so their values never appear in Properties. As a result, anything
    ''' that reads the store, including CustomSegments, does not see them.
    ''' </summary>
    Public Property Currency As String

    Public Property ExchangeRate As String

    Public Property Period As String
        Get
            Return GetPropertyValue(Of String)("period")
        End Get
        Set(value As String)
            SetPropertyValue("period", value)
        End Set
    End Property

    ''' <summary>
    ''' Date? lets an unset date be stored as Nothing, which stays distinct from any real date.
    ''' </summary>
    Public Property TransactionDate As Date?
        Get
            Return GetPropertyValue(Of Date?)("transactiondate")
        End Get
        Set(value As Date?)
            SetPropertyValue("transactiondate", value)
        End Set
    End Property

    Public Property Memo As String
        Get
            Return GetPropertyValue(Of String)("memo")
        End Get
        Set(value As String)
            SetPropertyValue("memo", value)
        End Set
    End Property

    Public Property ReversalDate As Date?
        Get
            Return GetPropertyValue(Of Date?)("reversaldate")
        End Get
        Set(value As Date?)
            SetPropertyValue("reversaldate", value)
        End Set
    End Property

    Public Property DeferEntry As Boolean
        Get
            Return GetPropertyValue(Of Boolean)("deferentry")
        End Get
        Set(value As Boolean)
            SetPropertyValue("deferentry", value)
        End Set
    End Property

    Public ReadOnly Property CustomSegments As IEnumerable(Of CustomSegmentDefinition)
        Get
            ' OfType keeps only values that are CustomSegmentDefinition instances, so with "memo"
            ' set and two segment values stored, the result has 2 items. ToArray takes a snapshot,
            ' so later SetPropertyValue calls do not change an array already returned.
            Return Properties.Values.OfType(Of CustomSegmentDefinition)().ToArray()
        End Get
    End Property

    ''' <summary>
    ''' The list starts empty so that the JournalLine(parent) constructor can call Add without a
    ''' null check. If this property is assigned a new list, lines added earlier are no longer
    ''' reachable from this header.
    ''' </summary>
    Public Property Lines As IList(Of JournalLine) = New List(Of JournalLine)

End Class

Partial Public Class JournalLine
    Inherits Entity

    Public Const EntityLogicalName As String = "journalline"

    Sub New()
        ' Every line gets "journalline" as its entity name through the base constructor.
        MyBase.New(EntityLogicalName)
    End Sub

    Sub New(ByVal parent As JournalHeader)
        ' The parameterless constructor must run first so the base entity name is set before the
        ' line is added to the parent. A Nothing parent throws at parent.Lines, and by then the
        ' line has already been constructed.
        Me.New()
        parent.Lines.Add(Me)
    End Sub


    Public Property Account As String
        Get
            Return GetPropertyValue(Of String)("account")
        End Get
        Set(value As String)
            SetPropertyValue("account", value)
        End Set
    End Property

    ''' <summary>
    ''' AccountType records the NetSuiteReferenceType for the value stored under "account",
    ''' following the same key-plus-"type" pattern as the header's Subsidiary.
    ''' </summary>
    Public Property AccountType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("accounttype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("accounttype", value)
        End Set
    End Property

    Public Property Value As Double?
        Get
            ' Value, Debit and Credit are separate Double? entries, and nothing here derives one
            ' from another. An unset amount is Nothing, which is distinct from 0.
            Return GetPropertyValue(Of Double?)("value")
        End Get
        Set(value As Double?)
            SetPropertyValue("value", value)
        End Set
    End Property

    Public Property Debit As Double?
        Get
            Return GetPropertyValue(Of Double?)("debit")
        End Get
        Set(value As Double?)
            SetPropertyValue("debit", value)
        End Set
    End Property

    Public Property Credit As Double?
        Get
            Return GetPropertyValue(Of Double?)("credit")
        End Get
        Set(value As Double?)
            SetPropertyValue("credit", value)
        End Set
    End Property

    Public Property Memo As String
        Get
            Return GetPropertyValue(Of String)("memo")
        End Get
        Set(value As String)
            SetPropertyValue("memo", value)
        End Set
    End Property

    'EntityReference Entity
    Public Property Employee As String
        Get
            Return GetPropertyValue(Of String)("employee")
        End Get
        Set(value As String)
            SetPropertyValue("employee", value)
        End Set
    End Property

    ''' <summary>
    ''' EmployeeType pairs with Employee under "employeetype", in the same way AccountType pairs
    ''' with Account.
    ''' </summary>
    Public Property EmployeeType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("employeetype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("employeetype", value)
        End Set
    End Property


    'EntityReference Department
    Public Property Department As String
        Get
            Return GetPropertyValue(Of String)("department")
        End Get
        Set(value As String)
            SetPropertyValue("department", value)
        End Set
    End Property

    Public Property DepartmentType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("departmenttype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("departmenttype", value)
        End Set
    End Property

    'EntityReference Class
    Public Property [Class] As String
        Get
            ' Class is bracketed because it is a Visual Basic keyword; the stored key is still
            ' plain "class".
            Return GetPropertyValue(Of String)("class")
        End Get
        Set(value As String)
            SetPropertyValue("class", value)
        End Set
    End Property

    Public Property ClassType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("classtype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("classtype", value)
        End Set
    End Property

    'EntityReference Location
    Public Property Location As String
        Get
            Return GetPropertyValue(Of String)("location")
        End Get
        Set(value As String)
            SetPropertyValue("location", value)
        End Set
    End Property

    Public Property LocationType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("locationtype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("locationtype", value)
        End Set
    End Property

    'EntityReference RelatedAsset
    Public Property RelatedAsset As String
        Get
            ' Unlike the other reference fields, RelatedAsset has no companion type property, so
            ' only the string is stored.
            Return GetPropertyValue(Of String)("relatedasset")
        End Get
        Set(value As String)
            SetPropertyValue("relatedasset", value)
        End Set
    End Property


    Public Property Schedule As String
        Get
            Return GetPropertyValue(Of String)("schedule")
        End Get
        Set(value As String)
            SetPropertyValue("schedule", value)
        End Set
    End Property

    ''' <summary>
    ''' StartDate and EndDate are stored independently as Date?, and the setters do not compare
    ''' them.
    ''' </summary>
    Public Property StartDate As Date?
        Get
            Return GetPropertyValue(Of Date?)("startdate")
        End Get
        Set(value As Date?)
            SetPropertyValue("startdate", value)
        End Set
    End Property

    Public Property EndDate As Date?
        Get
            Return GetPropertyValue(Of Date?)("enddate")
        End Get
        Set(value As Date?)
            SetPropertyValue("enddate", value)
        End Set
    End Property

    Public Property Residual As String
        Get
            ' Residual is kept as a string and stored exactly as given, with no numeric parsing
            ' here.
            Return GetPropertyValue(Of String)("residual")
        End Get
        Set(value As String)
            SetPropertyValue("residual", value)
        End Set
    End Property


    'EntityReference TaxCode
    Public Property TaxCode As String
        Get
            Return GetPropertyValue(Of String)("taxcode")
        End Get
        Set(value As String)
            SetPropertyValue("taxcode", value)
        End Set
    End Property

    ''' <summary>
    ''' TaxCodeType and TaxAccountType follow the same pairing, under the keys "taxcodetype" and
    ''' "taxaccounttype".
    ''' </summary>
    Public Property TaxCodeType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("taxcodetype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("taxcodetype", value)
        End Set
    End Property

    'EntityReference TaxAccount
    Public Property TaxAccount As String
        Get
            Return GetPropertyValue(Of String)("taxaccount")
        End Get
        Set(value As String)
            SetPropertyValue("taxaccount", value)
        End Set
    End Property

    Public Property TaxAccountType As NetSuiteReferenceType
        Get
            Return GetPropertyValue(Of NetSuiteReferenceType)("taxaccounttype")
        End Get
        Set(value As NetSuiteReferenceType)
            SetPropertyValue("taxaccounttype", value)
        End Set
    End Property

    Public Property TaxAmount As Double?
        Get
            ' TaxAmount is a Double? stored separately and is not computed from Value, Debit or
            ' Credit here.
            Return GetPropertyValue(Of Double?)("taxamount")
        End Get
        Set(value As Double?)
            SetPropertyValue("taxamount", value)
        End Set
    End Property

    Public ReadOnly Property CustomSegments As IEnumerable(Of CustomSegmentDefinition)
        Get
            ' This reads only the line's own Properties, so segments set on the header are not
            ' included, and the result is again a snapshot array.
            Return Properties.Values.OfType(Of CustomSegmentDefinition)().ToArray()
        End Get
    End Property

End Class
