''' <summary>
''' Source contract whose only member returns MappingType records as a sequence.
''' </summary>
Public Interface IMappingTypeRepository

    Function GetAll() As IEnumerable(Of MappingType)

End Interface
