' Adds a custom record through the service, filling in its record type from the customization
' looked up by name when recType is unset; a recType already set is kept.
Imports Fenmetia.Insight.NetSuite.WebServices

Public Module INetSuiteServiceExtensions_Add

    <System.Runtime.CompilerServices.Extension>
    Public Function Add(target As INetSuiteService, recordTypeName As String, record As CustomRecord) As WriteResponse
        If record.recType Is Nothing Then
            record.recType = New RecordRef With {
                .internalId = NetSuiteCustomizations.GetCustomization(target, recordTypeName).internalId
            }
        End If

        Return target.Add(record)
    End Function


End Module
