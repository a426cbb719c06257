''' <summary>
''' Caches, per service instance, the list of custom record type references fetched from NetSuite,
''' and looks one up by name. The first request for a service fetches the list under a lock. Later
''' calls for that service reuse the list without another web call.
''' </summary>
Public Class NetSuiteCustomizations

    Private Shared _customizations As New Dictionary(Of INetSuiteService, CustomizationsList)

    Public Shared Function GetCustomization(service As INetSuiteService, name As String) As WebServices.CustomizationRef
        ' Returns Nothing when no reference has that exact name.
        Return GetCustomizations(service)(name)
    End Function

    Private Shared Function GetCustomizations(service As INetSuiteService) As CustomizationsList
        ' The lock makes the check-then-add atomic, so concurrent first calls for one service
        ' fetch only once. The fetch runs inside the lock.
        SyncLock _customizations
            If Not _customizations.ContainsKey(service) Then
                _customizations.Add(service, New CustomizationsList(service))
            End If
            Return _customizations(service)
        End SyncLock
    End Function

    Private Class CustomizationsList
        Inherits List(Of WebServices.CustomizationRef)

        Private _service As INetSuiteService

        Public Sub New(service As INetSuiteService)
            _service = service
            AddCustomizations(service)
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As WebServices.CustomizationRef
            Get
                Return Me.Where(Function(customizationRef) customizationRef.name = name).FirstOrDefault()
            End Get
        End Property

        Private Sub AddCustomizations(service As INetSuiteService)

            Dim customizationType = New WebServices.CustomizationType() With {
                    .getCustomizationType = WebServices.GetCustomizationType.customRecordType,
                    .getCustomizationTypeSpecified = True
            }

            Dim getCustomizationIdResult As WebServices.GetCustomizationIdResult = service.GetCustomizationId(customizationType, True)
            Dim status = getCustomizationIdResult.status
            ' On failure the exception leaves the constructor, so nothing is cached and the next
            ' call retries the fetch.
            If status.isSuccess Then
                AddRange(getCustomizationIdResult.customizationRefList)
            Else
                Throw SuiteTalkFactory.NewApplicationException(status.statusDetail)
            End If


        End Sub

    End Class

End Class
