Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace WebServices

    ''' <summary>
    ''' The serializer writes and reads each member by its exact name, so the spelling is the value
    ''' sent on the wire and renaming a member changes the message. RecordRef.type uses this list,
    ''' and a type that was never set holds account, the first member.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum RecordType
        account
        accountingPeriod
        budgetCategory
        classification
        customer
        customRecord
        customRecordType
        department
        employee
        job
        journalEntry
        location
        salesTaxItem
        subsidiary
        taxAcct
    End Enum

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum GetAllRecordType
        budgetCategory
        taxAcct
    End Enum

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum GetCustomizationType
        customRecordType
        otherCustomField
        transactionBodyCustomField
        transactionColumnCustomField
    End Enum

    ''' <summary>
    ''' The leading underscore is part of the wire value, so _freeFormText is sent and read as that
    ''' text. It is also what any fieldType left unset goes out as.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum CustomizationFieldType
        _freeFormText
        _listRecord
    End Enum

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum SearchStringFieldOperator
        ''' <summary>
        ''' The brackets only escape a Visual Basic keyword, so the value written is the bare name,
        ''' here is and below ERROR.
        ''' </summary>
        [is]
        notEmpty
    End Enum

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum SearchLongFieldOperator
        equalTo
    End Enum

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum SearchMultiSelectFieldOperator
        anyOf
    End Enum

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum SearchEnumMultiSelectFieldOperator
        anyOf
    End Enum

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.CoreTypes)>
    Public Enum StatusDetailType
        [ERROR]
        WARN
        INFO
    End Enum

    ''' <summary>
    ''' Only these names can be read back. A statusDetail whose code is any other name makes
    ''' deserializing the reply fail, so reading a further code means adding it here.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.FaultTypes)>
    Public Enum StatusDetailCodeType
        INVALID_KEY_OR_REF
        INVALID_LOGIN_CREDENTIALS
        INVALID_SEARCH
        RCRD_DSNT_EXIST
        UNEXPECTED_ERROR
        USER_ERROR
    End Enum
End Namespace
