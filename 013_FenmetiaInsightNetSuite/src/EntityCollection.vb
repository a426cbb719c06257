''' <summary>
''' Holds a list of Entity values under an entity name; the list can be replaced at any time through
''' Entities.
''' </summary>
Public Class EntityCollection
    Private _entities As IList(Of Entity)
    Private _entityName As String

    Public Sub New(list As IList(Of Entity))
        _entities = list
    End Sub

    Public Property Entities As IList(Of Entity)
        Get
            ' A Nothing list, from the constructor or the setter, is replaced by a new empty list
            ' when read.
            If _entities Is Nothing Then
                _entities = New List(Of Entity)
            End If
            Return _entities
        End Get
        Set(value As IList(Of Entity))
            _entities = value
        End Set
    End Property

    Public Property EntityName As String
        Get
            Return _entityName
        End Get
        Set(value As String)
            _entityName = value
        End Set
    End Property
End Class
