''' <summary>
''' View model contract for one sheet's mappings that holds all MappingType entries, exposes root
''' and child mapping type lists and whether a child can be added, tracks the selected mapping and
''' the selection address, and carries errors.
''' </summary>
Public Interface ISheetMappingViewModel
    Inherits IBaseViewModel

    Property AllMappingTypes As IEnumerable(Of MappingType)

    ReadOnly Property ChildMappingTypes As IEnumerable(Of MappingType)

    ReadOnly Property CanAddChildMapping As Boolean

    ReadOnly Property RootMappingTypes As IEnumerable(Of MappingType)

    ReadOnly Property SheetName As String

    Property SelectedSheetMapping As SheetMapping

    Property SelectionAddress As String

    Property SheetMappings As IList(Of SheetMapping)

    Property Errors As IEnumerable(Of MappingError)

    Sub AddSheetMapping(mappingType As MappingType)

    Sub DeleteSheetMapping(sm As SheetMapping)

End Interface
