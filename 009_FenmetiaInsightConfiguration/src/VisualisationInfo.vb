' Describes a visualisation for XML serialization: a control definition element and an insert size
' mode attribute, plus connection number, prefetch query and drill-down, on top of the inherited
' object settings. IVisualisation sees a read-only view, served by private explicit
' implementations that forward to the public properties.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Xml.Serialization
Namespace Fenmetia.Insight.Configuration
Public Class VisualisationInfo
    Inherits XDIFObjectBaseInfo
    Implements IVisualisation

    ''' <summary>
    ''' Returns the stored ControlDefinitionInfo itself, typed as IControlDefinition, so both views
    ''' reach one object.
    ''' </summary>
    Private ReadOnly Property _base_ControlDefinition As IControlDefinition Implements IVisualisation.ControlDefinition
        Get
            Return ControlDefinition
        End Get
    End Property

    <XmlElement()>
    Public Property ControlDefinition As ControlDefinitionInfo
        Get
            Return _ControlDefinition
        End Get
        Set(ByVal value As ControlDefinitionInfo)
            _ControlDefinition = value
        End Set
    End Property
    Private _ControlDefinition As ControlDefinitionInfo

    <XmlAttributeAttribute()>
    Public Property InsertSizeMode As VisualisationInsertSizeMode
        Get
            Return _InsertSizeMode
        End Get
        Set(ByVal value As VisualisationInsertSizeMode)
            _InsertSizeMode = value
        End Set
    End Property
    Private _InsertSizeMode As VisualisationInsertSizeMode

    ''' <summary>
    ''' Overridden only to attach StudioIgnore; get and set forward to the base property unchanged.
    ''' </summary>
    <StudioIgnore()> Public Overrides Property ResultQuery As QueryInfo
        Get
            Return MyBase.ResultQuery
        End Get
        Set(value As QueryInfo)
            MyBase.ResultQuery = value
        End Set
    End Property

    <XmlAttributeAttribute(), StudioIgnore()> Public Property ConnectionNo As String
    <XmlElement(), StudioIgnore()> Public Property PrefetchQuery As QueryInfo
    <XmlElement("DrillDown"), StudioIgnore()> Public Property DrillDown As DrilldownInfo

    ''' <summary>
    ''' Forwards to InsertSizeMode, so interface callers read the serialized value.
    ''' </summary>
    Private ReadOnly Property _base_InsertSizeMode As VisualisationInsertSizeMode Implements IVisualisation.InsertSizeMode
        Get
            Return Me.InsertSizeMode
        End Get
    End Property
End Class
End Namespace
