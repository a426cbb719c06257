''' <summary>
''' Typed list of DKeyValue entries with no members of its own.
''' </summary>
Class DKeyValueCollection : Inherits List(Of DKeyValue)
End Class
