''' <summary>
''' SheetMapping storage contract: insert, update and delete take a record, and listing takes an
''' optional sheet name that defaults to Nothing.
''' </summary>
Public Interface ISheetMappingRespository

    Sub Insert(sheetMapping As SheetMapping)

    Sub Delete(sheetMapping As SheetMapping)

    Sub Update(sheetMapping As SheetMapping)

    Function GetSheetMappings(Optional sheetName As String = Nothing) As IEnumerable(Of SheetMapping)

End Interface
