' Defines a plain record that XmlSerializer maps to and from an XML element in the namespace URN
' set on the type. It holds one deposit entry: an apply flag, document and line numbers, a date,
' reference and currency strings, and three amounts. Every member is a private field behind a
' get/set property, with no validation or logic. Each value-type property is paired with a Boolean
' flag ending in Specified. The serializer checks that flag to decide whether to write the
' element, and sets it when it reads the element back. The two string properties have no flag and
' are left out when they are Nothing.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Xml.Serialization

Namespace WebServices

    ''' <summary>
    ''' XmlType fixes the XML namespace, so renaming the class or namespace does not change the wire
    ''' format. DebuggerStepThrough makes the debugger skip over these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),
     System.SerializableAttribute(),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:customers_2023_1.transactions.webservices.netsuite.com")>
    Public Class CustomerPaymentDeposit

        Private applyField As Boolean

        ''' <summary>
        ''' Starts as False, so a new instance writes no apply element until the caller sets
        ''' applySpecified to True.
        ''' </summary>
        Private applyFieldSpecified As Boolean

        Private docField As Long

        Private docFieldSpecified As Boolean

        Private lineField As Long

        Private lineFieldSpecified As Boolean

        Private depositDateField As Date

        Private depositDateFieldSpecified As Boolean

        ''' <summary>
        ''' Strings have no Specified companion, because a Nothing reference already means the
        ''' element is absent.
        ''' </summary>
        Private refNumField As String

        Private totalField As Double

        Private totalFieldSpecified As Boolean

        Private remainingField As Double

        Private remainingFieldSpecified As Boolean

        Private currencyField As String

        Private amountField As Double

        Private amountFieldSpecified As Boolean

        ''' <summary>
        ''' A Boolean cannot express "unset", so False alone is ambiguous without applySpecified.
        ''' </summary>
        Public Property apply() As Boolean
            Get
                Return Me.applyField
            End Get
            Set(value As Boolean)
                Me.applyField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag out of the XML itself; the serializer links it to apply purely
        ''' by the Specified name suffix.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property applySpecified() As Boolean
            Get
                Return Me.applyFieldSpecified
            End Get
            Set(value As Boolean)
                Me.applyFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Long maps to xs:long. A value of 0 is indistinguishable from "never set" unless
        ''' docSpecified is checked.
        ''' </summary>
        Public Property doc() As Long
            Get
                Return Me.docField
            End Get
            Set(value As Long)
                Me.docField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property docSpecified() As Boolean
            Get
                Return Me.docFieldSpecified
            End Get
            Set(value As Boolean)
                Me.docFieldSpecified = value
            End Set
        End Property

        Public Property line() As Long
            Get
                Return Me.lineField
            End Get
            Set(value As Long)
                Me.lineField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property lineSpecified() As Boolean
            Get
                Return Me.lineFieldSpecified
            End Get
            Set(value As Boolean)
                Me.lineFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Unset, this holds Date's default minimum value. Date is written as xs:dateTime only when
        ''' depositDateSpecified is True.
        ''' </summary>
        Public Property depositDate() As Date
            Get
                Return Me.depositDateField
            End Get
            Set(value As Date)
                Me.depositDateField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property depositDateSpecified() As Boolean
            Get
                Return Me.depositDateFieldSpecified
            End Get
            Set(value As Boolean)
                Me.depositDateFieldSpecified = value
            End Set
        End Property

        Public Property refNum() As String
            Get
                Return Me.refNumField
            End Get
            Set(value As String)
                Me.refNumField = value
            End Set
        End Property

        ''' <summary>
        ''' total, remaining and amount are Doubles and follow the same flag rule, so each needs its
        ''' own Specified set before it is sent.
        ''' </summary>
        Public Property total() As Double
            Get
                Return Me.totalField
            End Get
            Set(value As Double)
                Me.totalField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property totalSpecified() As Boolean
            Get
                Return Me.totalFieldSpecified
            End Get
            Set(value As Boolean)
                Me.totalFieldSpecified = value
            End Set
        End Property

        Public Property remaining() As Double
            Get
                Return Me.remainingField
            End Get
            Set(value As Double)
                Me.remainingField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property remainingSpecified() As Boolean
            Get
                Return Me.remainingFieldSpecified
            End Get
            Set(value As Boolean)
                Me.remainingFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Like refNum, currency is omitted when Nothing.
        ''' </summary>
        Public Property currency() As String
            Get
                Return Me.currencyField
            End Get
            Set(value As String)
                Me.currencyField = value
            End Set
        End Property

        ''' <summary>
        ''' Example: setting amount to 25.0 but leaving amountSpecified False sends no amount
        ''' element at all, so both must be set.
        ''' </summary>
        Public Property amount() As Double
            Get
                Return Me.amountField
            End Get
            Set(value As Double)
                Me.amountField = value
            End Set
        End Property

        ''' <summary>
        ''' After deserializing, this is True only if the element was present. Read it before
        ''' treating an amount of 0 as a real value.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property amountSpecified() As Boolean
            Get
                Return Me.amountFieldSpecified
            End Get
            Set(value As Boolean)
                Me.amountFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
