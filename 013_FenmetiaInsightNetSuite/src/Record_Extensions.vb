' Turns a web-services record into a reference holding only its internal id, read by reflection so
' any record type exposing an internalId property works. Only ToRecordRef is an extension method;
' ToCustomRecordRef is called as a plain module function.
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports Fenmetia.Insight.NetSuite.WebServices

Public Module Record_Extensions

    <Extension()>
    Public Function ToRecordRef(record As Record) As RecordRef
        Dim typeOfRecord As Type = record.GetType()
        Dim property_internalId As PropertyInfo = typeOfRecord.GetProperty("internalId")
        ' The lookup matches the property name exactly, case included; a record type without it
        ' raises NetSuiteException naming that type.
        If property_internalId IsNot Nothing Then
            Dim internalId As Object = property_internalId.GetValue(record)
            Return New RecordRef With {.internalId = internalId.ToString()}
        Else
            Throw New NetSuiteException(String.Format("Unable to create record ref of type {0}", typeOfRecord.ToString()))
        End If
    End Function

    Public Function ToCustomRecordRef(record As Record) As CustomRecordRef
        Dim typeOfRecord As Type = record.GetType()
        Dim property_internalId As PropertyInfo = typeOfRecord.GetProperty("internalId")
        If property_internalId IsNot Nothing Then
            Dim internalId As Object = property_internalId.GetValue(record)
            Return New CustomRecordRef With {.internalId = internalId.ToString()}
        Else
            Throw New NetSuiteException(String.Format("Unable to create record ref of type {0}", typeOfRecord.ToString()))
        End If
    End Function
End Module
