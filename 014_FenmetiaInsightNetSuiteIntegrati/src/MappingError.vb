''' <summary>
''' Describes a failed mapping: its id, name, message and invalid columns.
''' </summary>
Public Class MappingError

	Public Property MappingId() As Guid

	Public Property MappingName() As String

	Public Property Message() As String

	Public Property InvalidColumns() As IEnumerable(Of String)

End Class
