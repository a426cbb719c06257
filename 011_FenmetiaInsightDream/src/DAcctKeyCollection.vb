''' <summary>
''' Typed list of DAcctKey entries with no members of its own.
''' </summary>
Public Class DAcctKeyCollection : Inherits List(Of DAcctKey)

End Class
