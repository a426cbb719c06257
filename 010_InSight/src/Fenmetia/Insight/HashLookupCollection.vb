Namespace Fenmetia.Insight

    ''' <summary>
    ''' Items grouped by a hash of theirs, so the candidates for a match are found without a scan.
    ''' The indexer gives an empty group for a hash that holds nothing.
    ''' </summary>
    Friend Class HashLookupCollection(Of T)
        Implements ILookup(Of Integer, T)

        ''' <summary>
        ''' Each key's list is never left empty, because Remove drops a group once its last element
        ''' goes; Count and Contains therefore only see hashes that still hold items.
        ''' </summary>
        Private ReadOnly _groups As New Dictionary(Of Integer, List(Of T))
        Private ReadOnly _hash As Func(Of T, Integer)

        ''' <summary>
        ''' Items are added in the order given, and equal items or items sharing a hash land in the
        ''' same group.
        ''' </summary>
        Public Sub New(items As IEnumerable(Of T), hash As Func(Of T, Integer))
            _hash = hash
            For Each element In items
                Add(element)
            Next
        End Sub

        Public Sub Add(element As T)
            ' The hash is computed again on Remove, so an item whose hash changes after Add can no
            ' longer be found under its new key.
            Dim key = _hash(element)
            Dim group As List(Of T) = Nothing
            If Not _groups.TryGetValue(key, group) Then
                group = New List(Of T)
                _groups.Add(key, group)
            End If
            group.Add(element)
        End Sub

        Public Function Remove(element As T) As Boolean
            Dim key = _hash(element)
            Dim group As List(Of T) = Nothing
            ' List.Remove takes out only the first equal element, so a duplicate stays in the
            ' group.
            If Not _groups.TryGetValue(key, group) OrElse Not group.Remove(element) Then Return False
            If group.Count = 0 Then _groups.Remove(key)
            Return True
        End Function

        Default Public ReadOnly Property Item(key As Integer) As IEnumerable(Of T) Implements ILookup(Of Integer, T).Item
            Get
                Dim group As List(Of T) = Nothing
                If _groups.TryGetValue(key, group) Then Return group
                Return Enumerable.Empty(Of T)()
            End Get
        End Property

        ''' <summary>
        ''' This counts hashes, not items: three items under two hashes give 2.
        ''' </summary>
        Public ReadOnly Property Count As Integer Implements ILookup(Of Integer, T).Count
            Get
                Return _groups.Count
            End Get
        End Property

        Public Function Contains(key As Integer) As Boolean Implements ILookup(Of Integer, T).Contains
            Return _groups.ContainsKey(key)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IGrouping(Of Integer, T)) Implements IEnumerable(Of IGrouping(Of Integer, T)).GetEnumerator
            ' Each pair is flattened to key and element and grouped again by key on every call,
            ' and GroupBy builds all groups on the first MoveNext.
            Return _groups.SelectMany(Function(pair) pair.Value.Select(Function(element) New With {pair.Key, element})) _
                          .GroupBy(Function(entry) entry.Key, Function(entry) entry.element).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
