''' <summary>
''' Wraps one value passed to a call, with a flag for a missing argument and a typed Clone.
''' </summary>
Public Interface IArgument
    Inherits ICloneable

    ReadOnly Property IsMissing() As Boolean

    Overloads Function ToString() As String

    Property Value() As Object

    Overloads Function Clone() As IArgument


End Interface
