''' <summary>
''' Typed list of MParamNum pairs with no members of its own.
''' </summary>
Public Class MParamNumCollection : Inherits List(Of MParamNum)

End Class
