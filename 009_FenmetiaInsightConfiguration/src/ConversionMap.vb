' Immutable runtime view of one conversion mapping, copied value by value from its
' XML-deserialized ConversionMapInfo and exposed through IConversionMap.
Imports Insight.Interfaces.Excel

Namespace Fenmetia.Insight.Configuration
Public Class ConversionMap : Inherits NamedConfigurationNode : Implements IConversionMap

    ''' <summary>
    ''' Values are read once here, so later edits to the info object are not seen by this instance.
    ''' </summary>
    Public Sub New(conversionMapInfo As ConversionMapInfo)
        MyBase.New(conversionMapInfo.Name)
        _Enabled = conversionMapInfo.Enabled
        _From = conversionMapInfo.From
        _To = conversionMapInfo.To
        _Type = conversionMapInfo.Type
    End Sub

    Public ReadOnly Property Enabled As Boolean Implements IConversionMap.Enabled
    Public ReadOnly Property From As String Implements IConversionMap.From
    Public ReadOnly Property [To] As String Implements IConversionMap.To
    Public ReadOnly Property [Type] As ConversionMapType Implements IConversionMap.Type

End Class
End Namespace
