' Runtime form of a workbook upgrade, built from its deserialized WorkbookUpgradeInfo; each
' conversion map is rewrapped as a ConversionMap, while messages and supported providers are taken
' over as they are.
Imports Insight.Interfaces.Excel

Namespace Fenmetia.Insight.Configuration
Public Class WorkbookUpgrade : Inherits NamedConfigurationNode : Implements IWorkbookUpgrade

    Public Sub New(workbookUpgradeInfo As WorkbookUpgradeInfo)
        MyBase.New(workbookUpgradeInfo.Name)

        ' The collection gets this node as owner; workbookUpgradeInfo.ConversionMaps must not be
        ' Nothing, since it is enumerated here.
        Dim mapCollection = New NamedConfigurationNodeCollection(Of ConversionMap)(Me)
        For Each mapInfo In workbookUpgradeInfo.ConversionMaps
            mapCollection.Add(New ConversionMap(mapInfo))
        Next
        _ConversionMaps = mapCollection
        _Enabled = workbookUpgradeInfo.Enabled
        ' Arrays are assigned by reference, so this object and the info share them.
        _Messages = workbookUpgradeInfo.Messages
        _SupportedDataProviders = workbookUpgradeInfo.SupportedDataProviders
    End Sub

    Public ReadOnly Property ConversionMaps As IEnumerable(Of IConversionMap) Implements IWorkbookUpgrade.ConversionMaps
    Public ReadOnly Property Enabled As Boolean Implements IWorkbookUpgrade.Enabled
    Public ReadOnly Property Messages As IEnumerable(Of IMessage) Implements IWorkbookUpgrade.Messages

    Public ReadOnly Property SupportedDataProviders As IEnumerable(Of String) Implements IWorkbookUpgrade.SupportedDataProviders

End Class
End Namespace
