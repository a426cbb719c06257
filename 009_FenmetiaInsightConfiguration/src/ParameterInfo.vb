' Holds one parameter definition in a form XmlSerializer can read and write: scalar settings
' become XML attributes, Lookup becomes a child element, and child parameters nest under a
' Parameters element as further ParameterInfo objects, to any depth. The constructor sets defaults
' that remain when an attribute is absent. The same data is offered read-only through IParameter
' and IParameterBase by private explicit implementations that forward to the public properties, so
' interface callers see exactly what was set through the class.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Xml.Serialization
Namespace Fenmetia.Insight.Configuration
Public Class ParameterInfo
    Inherits ParameterBaseInfo
    Implements IParameter


    ''' <summary>
    ''' XmlSerializer runs this constructor before applying attributes, so ParameterOrder and
    ''' PrefetchMode keep these values whenever their attributes are missing from the XML.
    ''' </summary>
    Public Sub New()
        ' Integer.MaxValue gives an unnumbered parameter the largest possible order, so an
        ' ascending sort by Order would put it after every parameter with an explicit
        ' ParameterOrder.
        ParameterOrder = Integer.MaxValue
        Me.PrefetchMode = PrefetchMode.All
    End Sub


    <XmlAttributeAttribute()>
    Public Property Type As ParameterType
        Get
            Return _Type
        End Get
        Set(ByVal value As ParameterType)
            _Type = value
        End Set
    End Property
    Private _Type As ParameterType

    <XmlAttributeAttribute()>
    Public Property PrefetchItem As String
        Get
            Return _PrefetchItem
        End Get
        Set(ByVal value As String)
            _PrefetchItem = value
        End Set
    End Property
    Private _PrefetchItem As String

    <XmlAttributeAttribute()>
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
    Private _Description As String

    <XmlAttributeAttribute()>
    Public Property TableTypeName As String
        Get
            Return _TableTypeName
        End Get
        Set(ByVal value As String)
            _TableTypeName = value
        End Set
    End Property
    Private _TableTypeName As String

    <XmlAttributeAttribute()>
    Public Property ClientAggregationAction As ClientAggregationAction
        Get
            Return _ClientAggregationAction
        End Get
        Set(ByVal value As ClientAggregationAction)
            _ClientAggregationAction = value
        End Set
    End Property
    Private _ClientAggregationAction As ClientAggregationAction

    <XmlAttributeAttribute()>
    Public Property ParameterOrder As Integer
        Get
            Return _ParameterOrder
        End Get
        Set(ByVal value As Integer)
            _ParameterOrder = value
        End Set
    End Property
    Private _ParameterOrder As Integer

    <XmlAttributeAttribute()>
    Public Property [Key] As String
        Get
            Return _Key
        End Get
        Set(ByVal value As String)
            _Key = value
        End Set
    End Property
    Private _Key As String

    <XmlAttributeAttribute()>
    Public Property [Group] As String
        Get
            Return _Group
        End Get
        Set(ByVal value As String)
            _Group = value
        End Set
    End Property
    Private _Group As String

    ''' <summary>
    ''' Stays 0 when the attribute is absent, since the constructor leaves it untouched.
    ''' </summary>
    <XmlAttributeAttribute()>
    Public Property Repeat As Integer
        Get
            Return _Repeat
        End Get
        Set(ByVal value As Integer)
            _Repeat = value
        End Set
    End Property
    Private _Repeat As Integer


    ''' <summary>
    ''' Serialized as a Parameters element holding one Parameter element per child, each
    ''' deserialized as its own ParameterInfo with its own constructor defaults.
    ''' </summary>
    <XmlArray("Parameters")> <XmlArrayItem("Parameter")>
    Public Property Parameters As ParameterInfo()
        Get
            Return _Parameters
        End Get
        Set(ByVal value As ParameterInfo())
            _Parameters = value
        End Set
    End Property
    Private _Parameters As ParameterInfo()

    ''' <summary>
    ''' Feeds the base class's ordering from ParameterOrder, so Order and ParameterOrder always
    ''' report the same number.
    ''' </summary>
    Friend Overrides ReadOnly Property Order As Integer
        Get
            Return Me.ParameterOrder
        End Get
    End Property


    <XmlElement()>
    Public Property Lookup As ParameterLookupInfo
        Get
            Return _lookup
        End Get
        Set(ByVal value As ParameterLookupInfo)
            ' Links the lookup back to this parameter before storing it; assigning Nothing skips
            ' the call and leaves any previously assigned lookup's parent link as it was.
            If Not value Is Nothing Then value.SetParent(Me)
            _lookup = value
        End Set
    End Property
    Private _lookup As ParameterLookupInfo

    ''' <summary>
    ''' False unless the attribute is present and true; it is stored separately from PrefetchMode,
    ''' which defaults to All.
    ''' </summary>
    <XmlAttributeAttribute()>
    Public Property Prefetch As Boolean
        Get
            Return _Prefetch
        End Get
        Set(ByVal value As Boolean)
            _Prefetch = value
        End Set
    End Property
    Private _Prefetch As Boolean

    <XmlAttributeAttribute()>
    Public Property PreviewValue As String
        Get
            Return _PreviewValue
        End Get
        Set(ByVal value As String)
            _PreviewValue = value
        End Set
    End Property
    Private _PreviewValue As String

    ''' <summary>
    ''' Satisfies IParameterBase.DataType with the DataType member this class inherits, reading the
    ''' same value rather than keeping a copy.
    ''' </summary>
    Private ReadOnly Property _base_DataType As Interfaces.Excel.DataType Implements IParameterBase.DataType
        Get
            Return Me.DataType
        End Get
    End Property

    <XmlAttribute()>
    Public Property PrefetchMode As PrefetchMode
        Get
            Return _PrefetchMode
        End Get
        Set(ByVal value As PrefetchMode)
            _PrefetchMode = value
        End Set
    End Property
    Private _PrefetchMode As PrefetchMode


    ''' <summary>
    ''' Each private member from here on implements one IParameter member explicitly and only
    ''' returns the matching public property, so the interface is a read-only view over the same
    ''' backing fields.
    ''' </summary>
    Private ReadOnly Property _base_Description As String Implements IParameter.Description
        Get
            Return Me.Description
        End Get
    End Property

    Private ReadOnly Property _base_Lookup As ParameterLookupInfo Implements IParameter.Lookup
        Get
            Return Me.Lookup
        End Get
    End Property

    Private ReadOnly Property _base_Type As ParameterType Implements IParameter.Type
        Get
            Return Me.Type
        End Get
    End Property

    Private ReadOnly Property _base_PrefetchItem As String Implements IParameter.PrefetchItem
        Get
            Return Me.PrefetchItem
        End Get
    End Property

    Private ReadOnly Property _base_Prefetch As Boolean Implements IParameter.Prefetch
        Get
            Return Me.Prefetch
        End Get
    End Property


    Private ReadOnly Property _base_PreviewValue As String Implements IParameter.PreviewValue
        Get
            Return Me.PreviewValue
        End Get
    End Property

    Private ReadOnly Property _base_PrefetchMode As PrefetchMode Implements IParameter.PrefetchMode
        Get
            Return Me.PrefetchMode
        End Get
    End Property

    Private ReadOnly Property _base_TableTypeName As String Implements IParameter.TableTypeName
        Get
            Return Me.TableTypeName
        End Get
    End Property

    Private ReadOnly Property _base_ClientAggregationAction As ClientAggregationAction Implements IParameter.ClientAggregationAction
        Get
            Return Me.ClientAggregationAction
        End Get
    End Property

    Private ReadOnly Property _base_ParameterOrder As Integer Implements IParameter.ParameterOrder
        Get
            Return Me.ParameterOrder
        End Get
    End Property

    Private ReadOnly Property _base_Key As String Implements IParameter.Key
        Get
            Return Me.Key
        End Get
    End Property

    Private ReadOnly Property _base_Group As String Implements IParameter.Group
        Get
            Return Me.Group
        End Get
    End Property

    Private ReadOnly Property _base_Repeat As Integer Implements IParameter.Repeat
        Get
            Return Me.Repeat
        End Get
    End Property
    ''' <summary>
    ''' Returns the same array reference the public property holds, so changing an element through
    ''' the interface changes this parameter's children.
    ''' </summary>
    <XmlIgnoreAttribute()> Private ReadOnly Property _base_Parameters As ParameterInfo() Implements IParameter.Parameters
        Get
            Return Me.Parameters
        End Get
    End Property
End Class
End Namespace
