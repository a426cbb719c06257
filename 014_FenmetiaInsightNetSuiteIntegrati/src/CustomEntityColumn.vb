''' <summary>
''' An EntityColumn that also carries a CustomFieldType value.
''' </summary>
Public Class CustomEntityColumn

   Inherits EntityColumn

	Public Property CustomFieldType() As CustomFieldType

End Class
