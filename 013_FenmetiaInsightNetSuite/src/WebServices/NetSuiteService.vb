Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebServices

    ''' <summary>
    ''' XML namespaces of the 2023_1 schema, the version the settings URL names.
    ''' </summary>
    Friend Module XmlNamespaces
        ''' <summary>
        ''' Attribute arguments must be constants, which is why every namespace is a Const in this
        ''' module. The strings end up in each element and xsi:type the serializer writes, so
        ''' changing one without the others mixes schema versions in a single message.
        ''' </summary>
        Public Const Platform As String = "urn:platform_2023_1.webservices.netsuite.com"
        ''' <summary>
        ''' Messages holds the request and response wrappers of every operation and the root
        ''' elements of both headers.
        ''' </summary>
        Public Const Messages As String = "urn:messages_2023_1.platform.webservices.netsuite.com"
        ''' <summary>
        ''' Core holds the references, Status, the search, getAll and customization results, and the
        ''' base Record type.
        ''' </summary>
        Public Const Core As String = "urn:core_2023_1.platform.webservices.netsuite.com"
        Public Const Common As String = "urn:common_2023_1.platform.webservices.netsuite.com"
        ''' <summary>
        ''' Accounting, Employees, Financial, General and Customization are the namespaces of the
        ''' record classes. Each record's XmlType picks one, and it becomes part of that record's
        ''' xsi:type.
        ''' </summary>
        Public Const Accounting As String = "urn:accounting_2023_1.lists.webservices.netsuite.com"
        Public Const Employees As String = "urn:employees_2023_1.lists.webservices.netsuite.com"
        Public Const Financial As String = "urn:financial_2023_1.transactions.webservices.netsuite.com"
        Public Const General As String = "urn:general_2023_1.transactions.webservices.netsuite.com"
        Public Const Sales As String = "urn:sales_2023_1.transactions.webservices.netsuite.com"
        Public Const Customization As String = "urn:customization_2023_1.setup.webservices.netsuite.com"
        ''' <summary>
        ''' Of the shown types, only the enums use CoreTypes, and only StatusDetailCodeType uses
        ''' FaultTypes.
        ''' </summary>
        Public Const CoreTypes As String = "urn:types.core_2023_1.platform.webservices.netsuite.com"
        Public Const FaultTypes As String = "urn:types.faults_2023_1.platform.webservices.netsuite.com"
    End Module

    ''' <summary>
    ''' The SuiteTalk SOAP client. Every operation carries the tokenPassport and partnerInfo
    ''' headers as they stand on the instance when the call is made.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough(),
     DesignerCategory("code"),
     WebServiceBinding(Name:="NetSuiteBinding", [Namespace]:=XmlNamespaces.Platform)>
    Partial Public Class NetSuiteService
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' SoapHeader("tokenPassport") on each operation names this field, so renaming it breaks
        ''' the attribute. The base class reads the field when Invoke runs, so whatever object sits
        ''' here at call time is what that call sends.
        ''' </summary>
        Public tokenPassport As TokenPassport

        ''' <summary>
        ''' PartnerInfo works the same way: each operation's SoapHeader attribute names this field,
        ''' and the object here when the call is made is what is sent.
        ''' </summary>
        Public partnerInfo As PartnerInfo

        ''' <summary>
        ''' The class's Shared Sub New runs before this constructor, so the program's configuration
        ''' is already back in place when the URL is read. The value comes through My.Settings,
        ''' whose OnSettingsLoaded lays the .config's applicationSettings values over the built-in
        ''' ones. Url can be reassigned after construction, and the next Invoke posts to the new
        ''' value.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = Global.Fenmetia.Insight.NetSuite.My.Settings.Insight_NetSuite_Netsuite_WebServices_NetSuiteService
        End Sub

        ''' <summary>
        ''' Invoke finds this method's SOAP metadata by the string it is given, which must equal the
        ''' method's own name. In Wrapped style the record goes inside an add element in Messages,
        ''' and the reply's writeResponse child comes back as element 0 of the returned array. The
        ''' record's concrete class picks its xsi:type through Record's XmlInclude list.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("add", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function add(record As Record) As <XmlElement("writeResponse")> WriteResponse
            Return CType(Me.Invoke("add", New Object() {record})(0), WriteResponse)
        End Function

        ''' <summary>
        ''' XmlElement("record") writes the array as repeated record siblings directly under
        ''' addList, with no list element around them. Three records give three record elements, and
        ''' the reply is one writeResponseList.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("addList", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function addList(<XmlElement("record")> record() As Record) As <XmlElement("writeResponseList")> WriteResponseList
            Return CType(Me.Invoke("addList", New Object() {record})(0), WriteResponseList)
        End Function

        ''' <summary>
        ''' Update takes the same path as add. Only what serializes is sent, so a value-type
        ''' property whose Specified flag is False is left out of the message.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("update", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function update(record As Record) As <XmlElement("writeResponse")> WriteResponse
            Return CType(Me.Invoke("update", New Object() {record})(0), WriteResponse)
        End Function

        ''' <summary>
        ''' Each record in the array is written as its own record element, as in addList, and the
        ''' reply is again a single writeResponseList.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("updateList", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function updateList(<XmlElement("record")> record() As Record) As <XmlElement("writeResponseList")> WriteResponseList
            Return CType(Me.Invoke("updateList", New Object() {record})(0), WriteResponseList)
        End Function

        ''' <summary>
        ''' The two parameters become two children of deleteList: the repeated baseRef elements,
        ''' then deletionReason. DeletionReason has no members, so an instance of it writes an empty
        ''' element.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("deleteList", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function deleteList(<XmlElement("baseRef")> baseRef() As BaseRef, deletionReason As DeletionReason) As <XmlElement("writeResponseList")> WriteResponseList
            Return CType(Me.Invoke("deleteList", New Object() {baseRef, deletionReason})(0), WriteResponseList)
        End Function

        ''' <summary>
        ''' The brackets escape the keyword, so the method name, the string given to Invoke and the
        ''' SOAP element are all get. The parameter is the abstract BaseRef, so the caller passes a
        ''' RecordRef, CustomizationRef or CustomRecordRef, and the serializer marks which one with
        ''' xsi:type.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("get", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function [get](baseRef As BaseRef) As <XmlElement("readResponse")> ReadResponse
            Return CType(Me.Invoke("get", New Object() {baseRef})(0), ReadResponse)
        End Function

        ''' <summary>
        ''' The baseRef elements repeat directly under getList. The reply's readResponseList holds a
        ''' status and a readResponse array, each entry carrying its own status and record.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("getList", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function getList(<XmlElement("baseRef")> baseRef() As BaseRef) As <XmlElement("readResponseList")> ReadResponseList
            Return CType(Me.Invoke("getList", New Object() {baseRef})(0), ReadResponseList)
        End Function

        ''' <summary>
        ''' Unlike the write and read replies, the getAllResult element is in Core. The XmlElement
        ''' on the return value states this; without it the reply's element would not match what the
        ''' serializer expects.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("getAll", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function getAll(record As GetAllRecord) As <XmlElement("getAllResult", [Namespace]:=XmlNamespaces.Core)> GetAllResult
            Return CType(Me.Invoke("getAll", New Object() {record})(0), GetAllResult)
        End Function

        ''' <summary>
        ''' The reply carries the first results together with searchId, totalPages and pageIndex.
        ''' searchMoreWithId takes that searchId with a page index to fetch another page of the same
        ''' search.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("search", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function search(searchRecord As SearchRecord) As <XmlElement("searchResult", [Namespace]:=XmlNamespaces.Core)> SearchResult
            Return CType(Me.Invoke("search", New Object() {searchRecord})(0), SearchResult)
        End Function

        ''' <summary>
        ''' Both arguments are plain values and are always written. The reply is the same
        ''' SearchResult shape as search returns, with its own pageIndex set.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("searchMoreWithId", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function searchMoreWithId(searchId As String, pageIndex As Integer) As <XmlElement("searchResult", [Namespace]:=XmlNamespaces.Core)> SearchResult
            Return CType(Me.Invoke("searchMoreWithId", New Object() {searchId, pageIndex})(0), SearchResult)
        End Function

        ''' <summary>
        ''' The getCustomizationType attribute inside customizationType is written only when
        ''' getCustomizationTypeSpecified is True. If it is left False, the request carries no type.
        ''' includeInactives is a plain Boolean and is always sent.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("getCustomizationId", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function getCustomizationId(customizationType As CustomizationType, includeInactives As Boolean) As <XmlElement("getCustomizationIdResult", [Namespace]:=XmlNamespaces.Core)> GetCustomizationIdResult
            Return CType(Me.Invoke("getCustomizationId", New Object() {customizationType, includeInactives})(0), GetCustomizationIdResult)
        End Function

        ''' <summary>
        ''' The account string is sent as one element. The reply's dataCenterUrls gives
        ''' webservicesDomain and systemDomain as strings, and Url can be set from them before later
        ''' calls.
        ''' </summary>
        <SoapHeader("tokenPassport"), SoapHeader("partnerInfo"),
         SoapDocumentMethod("getDataCenterUrls", RequestNamespace:=XmlNamespaces.Messages, ResponseNamespace:=XmlNamespaces.Messages, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function getDataCenterUrls(account As String) As <XmlElement("getDataCenterUrlsResult", [Namespace]:=XmlNamespaces.Core)> GetDataCenterUrlsResult
            Return CType(Me.Invoke("getDataCenterUrls", New Object() {account})(0), GetDataCenterUrlsResult)
        End Function

    End Class

#Region " Headers "

    ''' <summary>
    ''' XmlRoot names the header element tokenPassport in Messages, while XmlType puts its child
    ''' elements in Core. timestamp is a Long with no Specified flag, so it is always written, as 0
    ''' if never set. String members left Nothing are omitted.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core), XmlRoot("tokenPassport", [Namespace]:=XmlNamespaces.Messages, IsNullable:=False)>
    Public Class TokenPassport
        Inherits SoapHeader
        Public Property account As String
        Public Property consumerKey As String
        Public Property token As String
        Public Property nonce As String
        Public Property timestamp As Long
        ''' <summary>
        ''' The signature is written as one element: algorithm becomes its attribute and Value its
        ''' text content.
        ''' </summary>
        Public Property signature As TokenPassportSignature
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class TokenPassportSignature
        <XmlAttribute()> Public Property algorithm As String
        <XmlText()> Public Property Value As String
    End Class

    ''' <summary>
    ''' Unlike TokenPassport, both the type and the root element of this header are in Messages.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Messages), XmlRoot("partnerInfo", [Namespace]:=XmlNamespaces.Messages, IsNullable:=False)>
    Public Class PartnerInfo
        Inherits SoapHeader
        Public Property partnerId As String
    End Class

#End Region

#Region " References "

    ''' <summary>
    ''' XmlInclude lets the serializer accept these three subclasses wherever a BaseRef is declared
    ''' and tag each one with xsi:type. A further subclass needs its own XmlInclude here, or
    ''' serializing it fails. name is an element, while the subclasses' ids are attributes.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core),
     XmlInclude(GetType(RecordRef)), XmlInclude(GetType(CustomizationRef)), XmlInclude(GetType(CustomRecordRef))>
    Public MustInherit Class BaseRef
        Public Property name As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class RecordRef
        Inherits BaseRef
        <XmlAttribute()> Public Property internalId As String
        ''' <summary>
        ''' An enum attribute is written only when typeSpecified is True. A RecordRef with
        ''' internalId "7" and the flag False serializes as internalId="7" alone, but with the flag
        ''' True and type unset it also writes type="account". When a reply is read, the flag is set
        ''' where the attribute was present.
        ''' </summary>
        <XmlAttribute()> Public Property type As RecordType
        <XmlIgnore()> Public Property typeSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class CustomizationRef
        Inherits BaseRef
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property scriptId As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class CustomRecordRef
        Inherits BaseRef
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property typeId As String
    End Class

    ''' <summary>
    ''' It carries only an internalId attribute and serves as the value of a SelectCustomFieldRef.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class ListOrRecordRef
        <XmlAttribute()> Public Property internalId As String
    End Class

    ''' <summary>
    ''' As with BaseRef, XmlInclude makes the three value kinds writable into customFieldList arrays
    ''' typed as CustomFieldRef. Each item is tagged with its subclass name through xsi:type, which
    ''' is how a reader knows whether value is a list reference, a string or a date.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core),
     XmlInclude(GetType(SelectCustomFieldRef)), XmlInclude(GetType(StringCustomFieldRef)), XmlInclude(GetType(DateCustomFieldRef))>
    Public MustInherit Class CustomFieldRef
        <XmlAttribute()> Public Property internalId As String
        <XmlAttribute()> Public Property scriptId As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SelectCustomFieldRef
        Inherits CustomFieldRef
        Public Property value As ListOrRecordRef
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class StringCustomFieldRef
        Inherits CustomFieldRef
        Public Property value As String
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class DateCustomFieldRef
        Inherits CustomFieldRef
        ''' <summary>
        ''' Date has no Specified flag here, so value is always written, as an xs:dateTime.
        ''' </summary>
        Public Property value As Date
    End Class

#End Region

#Region " Requests and results "

    ''' <summary>
    ''' statusDetail elements repeat directly under status, with no wrapper element, and isSuccess
    ''' is an attribute of status.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class Status
        <XmlElement("statusDetail")> Public Property statusDetail As StatusDetail()
        <XmlAttribute()> Public Property isSuccess As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class StatusDetail
        ''' <summary>
        ''' code and message are elements and type is an attribute. code and type each accept only
        ''' the names in their enums.
        ''' </summary>
        Public Property code As StatusDetailCodeType
        Public Property message As String
        <XmlAttribute()> Public Property type As StatusDetailType
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Messages)>
    Public Class WriteResponse
        ''' <summary>
        ''' The wrapper type is in Messages, but status is written and read in Core, as the
        ''' XmlElement sets. The same holds for the other three response types below.
        ''' </summary>
        <XmlElement([Namespace]:=XmlNamespaces.Core)> Public Property status As Status
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Messages)>
    Public Class WriteResponseList
        <XmlElement([Namespace]:=XmlNamespaces.Core)> Public Property status As Status
        ''' <summary>
        ''' Each writeResponse repeats directly under writeResponseList, next to the list's own
        ''' status.
        ''' </summary>
        <XmlElement("writeResponse")> Public Property writeResponse As WriteResponse()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Messages)>
    Public Class ReadResponse
        <XmlElement([Namespace]:=XmlNamespaces.Core)> Public Property status As Status
        ''' <summary>
        ''' record is declared as the abstract Record, so the reader picks the concrete class from
        ''' the reply's xsi:type using Record's XmlInclude list. A record kind not in that list
        ''' cannot be read.
        ''' </summary>
        Public Property record As Record
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Messages)>
    Public Class ReadResponseList
        <XmlElement([Namespace]:=XmlNamespaces.Core)> Public Property status As Status
        <XmlElement("readResponse")> Public Property readResponse As ReadResponse()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SearchResult
        Public Property status As Status
        ''' <summary>
        ''' totalRecords, totalPages and pageIndex are Integers with no Specified flag, so any that
        ''' is missing from a reply reads as 0.
        ''' </summary>
        Public Property totalRecords As Integer
        Public Property totalPages As Integer
        Public Property pageIndex As Integer
        Public Property searchId As String
        ''' <summary>
        ''' XmlArrayItem lays the records out as a recordList element holding record items.
        ''' IsNullable False means a Nothing entry is not written as a nil element.
        ''' </summary>
        <XmlArrayItem("record", IsNullable:=False)> Public Property recordList As Record()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class GetAllRecord
        ''' <summary>
        ''' As with RecordRef.type, this attribute is left out unless recordTypeSpecified is True.
        ''' With the flag True and the type never set, it sends budgetCategory, the enum's first
        ''' member.
        ''' </summary>
        <XmlAttribute()> Public Property recordType As GetAllRecordType
        <XmlIgnore()> Public Property recordTypeSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class GetAllResult
        Public Property status As Status
        <XmlArrayItem("record", IsNullable:=False)> Public Property recordList As Record()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class CustomizationType
        <XmlAttribute()> Public Property getCustomizationType As GetCustomizationType
        <XmlIgnore()> Public Property getCustomizationTypeSpecified As Boolean
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class GetCustomizationIdResult
        Public Property status As Status
        ''' <summary>
        ''' The refs arrive as customizationRef items inside a customizationRefList element, each
        ''' with internalId and scriptId attributes.
        ''' </summary>
        <XmlArrayItem("customizationRef", IsNullable:=False)> Public Property customizationRefList As CustomizationRef()
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class GetDataCenterUrlsResult
        Public Property status As Status
        Public Property dataCenterUrls As DataCenterUrls
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class DataCenterUrls
        Public Property webservicesDomain As String
        Public Property systemDomain As String
    End Class

    ''' <summary>
    ''' DeletionReason has no members, so an instance serializes as an empty element.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class DeletionReason
    End Class

    ''' <summary>Named by the completed-event-args of the operations this client does not make.</summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class SessionResponse
    End Class

    ''' <summary>
    ''' Like SessionResponse, this class and the ones after it have no members, so an element read
    ''' into them yields an empty object.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class AsyncStatusResult
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class AsyncResult
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class GetDeletedResult
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class GetAccountGovernanceInfoResult
    End Class

    <Serializable(), XmlType([Namespace]:=XmlNamespaces.Core)>
    Public Class GetIntegrationGovernanceInfoResult
    End Class

#End Region

End Namespace
