''' <summary>
''' Code module wrapper that exposes only its line count, as a Long.
''' </summary>
Public Interface ICodeModule
    ReadOnly Property CountOfLines() As Long
End Interface
