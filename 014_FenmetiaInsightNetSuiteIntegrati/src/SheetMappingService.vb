' Coordinates loading and saving of sheet mappings between a repository and the mapping type
' service. GetSheetMappings loads the mappings, attaches each one's MappingType looked up by name,
' and keeps the list in a buffer. Save compares the requested mappings for one sheet with those
' currently stored. Stored ones that were not requested are deleted, requested ones already stored
' are updated, and the rest are inserted.
Imports System.Collections.Generic
Imports System.Linq

Public Class SheetMappingService
    Implements ISheetMappingService

#Region " Variables "

    Private _SheetMappingRepository As ISheetMappingRespository
    Private _MappingTypeService As IMappingTypeService

    Private _SheetMappings As IList(Of SheetMapping)

#End Region

#Region " Constructors "

    Public Sub New(sheetMappingRepository As ISheetMappingRespository, mappingTypeService As IMappingTypeService)
        _SheetMappingRepository = sheetMappingRepository
        _MappingTypeService = mappingTypeService
    End Sub

#End Region

#Region " Properties "

    Private ReadOnly Property SheetMappingRepository As ISheetMappingRespository
        Get
            Return _SheetMappingRepository
        End Get
    End Property

    Private ReadOnly Property MappingTypeService As IMappingTypeService
        Get
            Return _MappingTypeService
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the SheetMappings buffer.
    ''' </summary>
    ''' <value>The sheet mappings.</value>
    ''' <remarks>The property will always return the Original (not modified) list. No modifications pending.</remarks>
    Private Property BufferedSheetMappings As IList(Of SheetMapping)
        Get
            Return _SheetMappings
        End Get
        Set
            _SheetMappings = Value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' The cast to IList works when the repository returns a List, as the Excel repository does;
    ''' the caller gets back the same buffered list.
    ''' </summary>
    Public Function GetSheetMappings(Optional sheetName As String = Nothing) As IEnumerable(Of SheetMapping) Implements ISheetMappingService.GetSheetMappings

        ' The repository will not return the mapping type here.
        ' We get the mapping type and put the attributes here.

        Dim result = SheetMappingRepository.GetSheetMappings(sheetName)

        ' Each lookup calls GetByName, which rebuilds all mapping types, so the cost grows with
        ' the number of mappings. An unknown name sets MappingType to Nothing.
        For Each mapping In result
            Dim mappingType = MappingTypeService.GetByName(mapping.MappingTypeName)
            mapping.MappingType = mappingType
        Next

        BufferedSheetMappings = CType(result, IList(Of SheetMapping))

        Return BufferedSheetMappings
    End Function

    Protected Function ValidateSheetMapping(sheetMapping As SheetMapping) As Object
        Return Nothing
    End Function

    Public Function Save(sheetMappings As IEnumerable(Of SheetMapping), sheetName As String) As Boolean Implements ISheetMappingService.Save

        ' Reloading from the repository gives the current stored state for this sheet only, so
        ' mappings on other sheets are neither compared nor deleted. Deletes run before adds, and
        ' the buffer is cleared afterwards because the stored mappings have changed.
        Dim originalSheetMappings = GetSheetMappings(sheetName)

        DeleteSheetMappings(originalSheetMappings, sheetMappings)

        AddOrUpdateSheetMappings(originalSheetMappings, sheetMappings)

        BufferedSheetMappings = Nothing

        Return True

    End Function

    Private Sub DeleteSheetMappings(originalSheetMappings As IEnumerable(Of SheetMapping), sheetMappings As IEnumerable(Of SheetMapping))

        ' Get the list of sheetMappings to delete
        Dim deletedSheetMappings As IEnumerable(Of SheetMapping) = originalSheetMappings.Except(sheetMappings)

        For Each sheetMapping As SheetMapping In deletedSheetMappings
            SheetMappingRepository.Delete(sheetMapping)
        Next

    End Sub

    Private Sub AddOrUpdateSheetMappings(originalSheetMappings As IEnumerable(Of SheetMapping), sheetMappings As IEnumerable(Of SheetMapping))

        ' A requested mapping that matches a stored one is updated and any other is inserted; for
        ' the Excel repository both do the same save.
        For Each sheetMapping As SheetMapping In sheetMappings
            If originalSheetMappings.Contains(sheetMapping) Then
                SheetMappingRepository.Update(sheetMapping)
            Else
                SheetMappingRepository.Insert(sheetMapping)
            End If
        Next

    End Sub

    <Obsolete()>
    Public Function GetBySheetName(sheetName As String) As IList(Of SheetMapping) Implements ISheetMappingService.GetBySheetName
        ' Loads mappings from every sheet and filters them in memory, refreshing the buffer as a
        ' side effect.
        Return GetSheetMappings().Where(Function(sm) sm.SheetName = sheetName).ToList()
    End Function

#End Region

End Class
