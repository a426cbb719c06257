''' <summary>
''' What Find looks in.
''' </summary>
Public Enum XlFindLookIn
    xlFormulas = -4123
    xlComments = -4144
    xlValues = -4163
End Enum
