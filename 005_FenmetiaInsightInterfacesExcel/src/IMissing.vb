''' <summary>
''' Holds a single read-only Value and, unlike most wrappers, is not an IExcelObject.
''' </summary>
Public Interface IMissing
    ReadOnly Property Value() As Object


End Interface
