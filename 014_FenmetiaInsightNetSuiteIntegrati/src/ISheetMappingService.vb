''' <summary>
''' Service contract that reads SheetMapping records for a sheet name and saves a set for one sheet,
''' returning a Boolean result.
''' </summary>
Public Interface ISheetMappingService

    Function GetBySheetName(sheetName As String) As IList(Of SheetMapping)

    Function GetSheetMappings(Optional sheetName As String = Nothing) As IEnumerable(Of SheetMapping)

    Function Save(sheetMappings As IEnumerable(Of SheetMapping), sheetName As String) As Boolean

End Interface
