#Region "    Entity    "

''' <summary>
''' Holds named values in Properties and named collections of related entities in
''' RelatedEntities; both are created empty on first read.
''' </summary>
Public Class Entity
    Public Sub New(logicalName As String)
        Me.LogicalName = logicalName
    End Sub

#Region "    Public Properties   "

    Private Parent As Entity

    Private _LogicalName As String

    Public Property LogicalName As String
        Get
            Return _LogicalName
        End Get
        Set(value As String)
            _LogicalName = value
        End Set
    End Property

    Private _ContextName As String

    Public Property ContextName As String
        Get
            Return _ContextName
        End Get
        Set(value As String)
            _ContextName = value
        End Set
    End Property


    Private _properties As IDictionary(Of String, Object)

    Public Property Properties As IDictionary(Of String, Object)
        Get
            ' Created on first read, so assigning Nothing only resets to a new empty
            ' dictionary at the next read.
            If _properties Is Nothing Then
                _properties = New Dictionary(Of String, Object)
            End If
            Return _properties
        End Get
        Set(value As IDictionary(Of String, Object))
            _properties = value
        End Set
    End Property

    Private _relatedEntities As RelatedEntityCollection

    Public Property RelatedEntities As RelatedEntityCollection
        Get
            If _relatedEntities Is Nothing Then
                _relatedEntities = New RelatedEntityCollection
            End If
            Return _relatedEntities
        End Get
        Set(value As RelatedEntityCollection)
            _relatedEntities = value
        End Set
    End Property

    ''' <summary>
    ''' Reading a key that is absent throws KeyNotFoundException; GetPropertyValue returns
    ''' Nothing instead. Writing goes through Properties, so the first write creates the
    ''' dictionary.
    ''' </summary>
    Default Public Overloads Property Item(attributeName As String) As Object
        Get
            Return Me.Properties(attributeName)
        End Get
        Set(value As Object)
            Me.Properties(attributeName) = value
        End Set
    End Property

#End Region

#Region "   Public Functions    "

    ''' <summary>
    ''' Determines whether the <see cref="Entity" /> contains a specified key.
    ''' </summary>
    ''' <param name="propertyName">The key.</param>
    ''' <returns>true if the <see cref="Entity" /> contains an element with the specified key; otherwise, false.</returns>
    Public Function Contains(propertyName As String) As Boolean
        Return Properties.ContainsKey(propertyName)
    End Function

    ''' <summary>
    ''' Gets the value of a property for the <see cref="Entity" /> instance.
    ''' </summary>
    ''' <typeparam name="T">The type of the property.</typeparam>
    ''' <param name="propertyLogicalName">The name of the property.</param>
    ''' <returns>The value of the property.</returns>
    ''' <seealso cref="GetPropertyValue(String)" />
    Public Overridable Function GetPropertyValue(Of T)(propertyLogicalName As String) As T
        ' A missing key and a stored Nothing both give Nothing, which for a value type T is
        ' its default, such as 0 or False.
        Dim value = GetPropertyValue(propertyLogicalName)

        ' DirectCast needs the stored type to match T exactly: a boxed Integer read as Long
        ' throws InvalidCastException rather than widening.
        If value IsNot Nothing Then Return DirectCast(value, T)
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the collection of related entities associated with the specified relationship.
    ''' </summary>
    ''' <typeparam name="T">The type that derives from <see cref="Entity" />.</typeparam>
    ''' <param name="relationshipName">The relationship for which to retrieve the related entity records.</param>
    ''' <returns>The collection of related entities.</returns>
    Protected Overridable Function GetRelatedEntities(Of T As Entity)(relationshipName As String) As IEnumerable(Of T)
        ' A blank or whitespace-only name is rejected with ArgumentNullException, not only a
        ' null one.
        If String.IsNullOrWhiteSpace(relationshipName) Then Throw New ArgumentNullException(NameOf(relationshipName))
        ' Returns Nothing, not an empty sequence, when the relationship was never set, so
        ' callers must check before enumerating.
        If Not RelatedEntities.Contains(relationshipName) OrElse RelatedEntities(relationshipName) Is Nothing Then Return Nothing

        ' Cast is deferred, so an entity that is not a T throws InvalidCastException during
        ' enumeration, not here.
        Return RelatedEntities(relationshipName).Entities.Cast(Of T)()
    End Function

    ''' <summary>
    ''' Sets the value of the specified property.
    ''' </summary>
    ''' <param name="propertyLogicalName">The name of the property.</param>
    ''' <param name="value">The value of the property.</param>
    Protected Overridable Sub SetPropertyValue(propertyLogicalName As String, value As Object)
        If String.IsNullOrWhiteSpace(propertyLogicalName) Then Throw New ArgumentNullException(NameOf(propertyLogicalName))

        Me(propertyLogicalName) = value
    End Sub

    ''' <summary>
    ''' Adds a related entity to the specified relationship.
    ''' </summary>
    ''' <typeparam name="T">The type that derives from <see cref="Entity" />.</typeparam>
    ''' <param name="relationshipName">The name of the relationship.</param>
    ''' <param name="entities">The related entities to add.</param>
    Protected Overridable Sub SetRelatedEntities(Of T As Entity)(relationshipName As String, entities As IEnumerable(Of T))
        If String.IsNullOrWhiteSpace(relationshipName) Then Throw New ArgumentNullException(NameOf(relationshipName))

        ' The sequence is enumerated twice, once by Any and once into the list, so a lazy
        ' query runs twice.
        If entities IsNot Nothing Then
            ' Validation happens before anything is stored, so a failing call leaves the
            ' existing relationship unchanged.
            If entities.Any(Function(e) String.IsNullOrWhiteSpace(e.LogicalName)) Then
                Throw New ArgumentException("An entity is missing a value for the 'LogicalName' property.", NameOf(entities))
            End If
        End If

        ' Passing Nothing stores a Nothing entry under the name instead of removing it, so
        ' Contains still reports the relationship.
        Dim relatedCollection = If(entities Is Nothing, Nothing, New EntityCollection(New List(Of Entity)(entities)))
        ' Replaces any collection already stored under this relationship name.
        RelatedEntities(relationshipName) = relatedCollection
    End Sub

#End Region

#Region "   Private Functions"

    ''' <summary>
    ''' Unlike the indexer, an absent key gives Nothing rather than an exception.
    ''' </summary>
    Private Function GetPropertyValue(propertyLogicalName As String) As Object
        If String.IsNullOrWhiteSpace(propertyLogicalName) Then Throw New ArgumentNullException(NameOf(propertyLogicalName))

        If Not Contains(propertyLogicalName) Then Return Nothing

        Return Me(propertyLogicalName)
    End Function

#End Region

End Class

#Region "   RelatedEntityCollection "

''' <summary>
''' Maps relationship names to collections. Keys use the default string comparison, so they are
''' case-sensitive, and the enumeration order is not guaranteed.
''' </summary>
Public NotInheritable Class RelatedEntityCollection
    Implements IEnumerable(Of KeyValuePair(Of String, EntityCollection))

    Private _innerDictionary As IDictionary(Of String, EntityCollection) = New Dictionary(Of String, EntityCollection)

    Default Public Property Item(key As String) As EntityCollection
        Get
            ' An absent key throws KeyNotFoundException; call Contains first.
            Return _innerDictionary(key)
        End Get
        Set(value As EntityCollection)
            _innerDictionary(key) = value
        End Set
    End Property

    ''' <summary>
    ''' Determines whether the <see cref="RelatedEntityCollection" /> contains a specified key.
    ''' </summary>
    ''' <param name="propertyName">The key.</param>
    ''' <returns>true if the <see cref="RelatedEntityCollection" /> contains an element with the specified key; otherwise, false.</returns>
    Public Function Contains(propertyName As String) As Boolean
        Return _innerDictionary.ContainsKey(propertyName)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, EntityCollection)) Implements IEnumerable(Of KeyValuePair(Of String, EntityCollection)).GetEnumerator
        Return _innerDictionary.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _innerDictionary.GetEnumerator()
    End Function
End Class

#End Region
#End Region
