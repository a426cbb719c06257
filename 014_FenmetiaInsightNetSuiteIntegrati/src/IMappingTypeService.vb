''' <summary>
''' Service contract for MappingType lookup: one entry by name, or the whole set.
''' </summary>
Public Interface IMappingTypeService

    Function GetByName(name As String) As MappingType

    Function GetAll() As IEnumerable(Of MappingType)

End Interface
