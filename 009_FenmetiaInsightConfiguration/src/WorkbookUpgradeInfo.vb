' XML form of a workbook upgrade: Enabled is an attribute, and conversion maps, messages and
' supported data providers are wrapped arrays of Mapping, Message and SupportedDataProvider
' elements.
Imports Insight.Interfaces.Excel
Imports System.Xml.Serialization

Namespace Fenmetia.Insight.Configuration
Public Class WorkbookUpgradeInfo : Inherits NamedConfigurationNode : Implements IWorkbookUpgrade

    ''' <summary>
    ''' Enabled defaults to true, so it stays on when the attribute is absent.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me.Enabled = True
    End Sub

    <XmlArray("ConversionMaps")>
    <XmlArrayItem("Mapping")>
    Public Property ConversionMaps As ConversionMapInfo()

    <XmlAttribute("Enabled")>
    Public Property Enabled As Boolean

    <XmlArray("Messages")>
    <XmlArrayItem("Message")>
    Public Property Messages As MessageInfo()

    <XmlArray("SupportedDataProviders")>
    <XmlArrayItem("SupportedDataProvider")>
    Public Property SupportedDataProviders As String()

    ''' <summary>
    ''' These private members implement IWorkbookUpgrade by returning the public arrays, which array
    ''' covariance lets pass as interface sequences; being private, XmlSerializer ignores them.
    ''' </summary>
    Private ReadOnly Property ConversionMaps1 As IEnumerable(Of IConversionMap) Implements IWorkbookUpgrade.ConversionMaps
        Get
            Return Me.ConversionMaps
        End Get
    End Property
    Private ReadOnly Property Enabled1 As Boolean Implements IWorkbookUpgrade.Enabled
        Get
            Return Me.Enabled
        End Get
    End Property
    Private ReadOnly Property Messages1 As IEnumerable(Of IMessage) Implements IWorkbookUpgrade.Messages
        Get
            Return Me.Messages
        End Get
    End Property
    Private ReadOnly Property SupportedDataProviders1 As IEnumerable(Of String) Implements IWorkbookUpgrade.SupportedDataProviders
        Get
            Return Me.SupportedDataProviders
        End Get
    End Property
End Class
End Namespace
