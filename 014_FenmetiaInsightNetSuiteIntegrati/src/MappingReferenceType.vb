''' <summary>
''' Three ways to express a mapping reference: Name, InternalId or ExternalId.
''' </summary>
Public Enum MappingReferenceType

    Name

    InternalId

    ExternalId

End Enum
