''' <summary>
''' Typed list of DNomKey entries with no members of its own.
''' </summary>
Public Class DNomKeyCollection : Inherits List(Of DNomKey)

End Class
