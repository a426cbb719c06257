''' <summary>
''' Read-only Object values for the Div0, NA, Null and Value errors; not an IExcelObject.
''' </summary>
Public Interface IError


    ReadOnly Property Div0() As Object

    ReadOnly Property NA() As Object


    ReadOnly Property [Null]() As Object


    ReadOnly Property Value() As Object


End Interface
