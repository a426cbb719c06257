' Queries over workbook upgrades, always skipping disabled upgrades and disabled conversion maps.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module IEnumerable_OfIWorkbookUpgrade
    <Extension>
    Public Function EnabledConversionMapExistsFromSource(target As IEnumerable(Of IWorkbookUpgrade), fromName As String) As Boolean
        ' The single name is wrapped in an array so both overloads share the same check.
        Return EnabledConversionMapExistsFromSources(target, New String() {fromName})
    End Function

    <Extension>
    Public Function EnabledConversionMapExistsFromSources(target As IEnumerable(Of IWorkbookUpgrade), fromNames As String()) As Boolean
        ' Source names match when they are equal ignoring case.
        Return GetEnabledConversionMaps(target).Where(Function(cm) fromNames.Contains(cm.From, StringComparer.OrdinalIgnoreCase)).Count > 0
    End Function

    <Extension>
    Public Function FindMessage(target As IEnumerable(Of IWorkbookUpgrade), name As String) As IMessage
        ' Messages are only searched in enabled upgrades; Nothing is returned when no name
        ' matches.
        Return target.
                Where(Function(wu) wu.Enabled).
                SelectMany(Function(wu) wu.Messages.
                Where(Function(m) m.Name = name)).
                FirstOrDefault()
    End Function

    <Extension>
    Public Function GetEnabledConversionMaps(target As IEnumerable(Of IWorkbookUpgrade)) As IEnumerable(Of IConversionMap)
        ' ToList makes the result a fixed snapshot, so the callers below filter a list instead of
        ' re-running the query.
        Return target.
                    Where(Function(wu) wu.Enabled).
                    SelectMany(Function(wu) wu.ConversionMaps.Where(Function(cm) cm.Enabled)).
                    ToList()
    End Function

    <Extension>
    Public Function GetEnabledConversionMapsFromSource(target As IEnumerable(Of IWorkbookUpgrade), fromName As String) As IEnumerable(Of IConversionMap)
        Return target.GetEnabledConversionMaps().Where(Function(cm) fromName.Equals(cm.From, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    <Extension>
    Public Function GetEnabledConversionMapsByType(target As IEnumerable(Of IWorkbookUpgrade), fromName As String, type As ConversionMapType) As IEnumerable(Of IConversionMap)
        ' A map must match both the source name, ignoring case, and the given ConversionMapType.
        Return target.GetEnabledConversionMaps().Where(Function(cm) fromName.Equals(cm.From, StringComparison.OrdinalIgnoreCase) And cm.Type.Equals(type)).ToList()
    End Function

End Module
End Namespace
