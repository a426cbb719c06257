' Presents a System.Runtime.Caching MemoryCache as a string-keyed dictionary of TValue. Adds,
' lookups, removals and enumeration are forwarded to the cache, and stored objects are cast back
' to TValue. Keys and Values are array snapshots, and Count is worked out from the cache on each
' call. Instances can be created only inside this assembly, around a cache the caller supplies.
Imports System.Runtime.Caching
Imports System.Collections.Generic
Imports System.Linq

Public Class MemoryCacheWrapper(Of TValue)
    Implements IDictionary(Of String, TValue)

    Private _memCache As Runtime.Caching.MemoryCache

    Friend Sub New(memCache As Runtime.Caching.MemoryCache)
        _memCache = memCache
    End Sub

    ''' <summary>
    ''' The pair form is reachable only through the ICollection interface and forwards to the keyed
    ''' Add.
    ''' </summary>
    Private Sub Add(item As KeyValuePair(Of String, TValue)) Implements ICollection(Of KeyValuePair(Of String, TValue)).Add
        Me.Add(item.Key, item.Value)
    End Sub

    Public Sub Clear() Implements ICollection(Of KeyValuePair(Of String, TValue)).Clear
        Throw New NotImplementedException()
    End Sub

    Public Function Contains(item As KeyValuePair(Of String, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of String, TValue)).Contains
        Throw New NotImplementedException()
    End Function

    Public Sub CopyTo(array() As KeyValuePair(Of String, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of String, TValue)).CopyTo
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of String, TValue)).Count
        Get
            Return _memCache.Count()
        End Get
    End Property


    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of String, TValue)).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Private Function Remove(item As KeyValuePair(Of String, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of String, TValue)).Remove
        Throw New NotImplementedException()
    End Function

    Public Sub Add(key As String, value As TValue) Implements IDictionary(Of String, TValue).Add
        ' MemoryCache.Add returns False instead of inserting when the key already exists, and that
        ' result is dropped, so the existing entry stays. The default CacheItemPolicy gives no
        ' expiration.
        _memCache.Add(key, value, New CacheItemPolicy())
    End Sub

    Public Function ContainsKey(key As String) As Boolean Implements IDictionary(Of String, TValue).ContainsKey
        Return _memCache.Contains(key)
    End Function

    Default Public Property Item(key As String) As TValue Implements IDictionary(Of String, TValue).Item
        Get
            Return DirectCast(_memCache(key), TValue)
        End Get
        Set(value As TValue)
            ' Setting goes through the cache indexer, which inserts the entry or replaces an
            ' existing one.
            _memCache(key) = value
        End Set
    End Property

    Public ReadOnly Property Keys As ICollection(Of String) Implements IDictionary(Of String, TValue).Keys
        Get
            Return _memCache.[Select](Function(item) item.Key).ToArray()
        End Get
    End Property

    Public Function Remove(key As String) As Boolean Implements IDictionary(Of String, TValue).Remove
        ' MemoryCache.Remove returns the removed object, so this is True only when an entry was
        ' present.
        Return _memCache.Remove(key) IsNot Nothing
    End Function

    Public Function TryGetValue(key As String, ByRef value As TValue) As Boolean Implements IDictionary(Of String, TValue).TryGetValue
        ' On a miss the ByRef value is left unchanged, not reset to its default.
        If _memCache.Contains(key) Then
            value = DirectCast(_memCache(key), TValue)
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of String, TValue).Values
        Get
            Return _memCache.[Select](Function(item) item.Value).Cast(Of TValue)().ToArray()
        End Get
    End Property

    Private Function System_Collections_Generic_IEnumerable_GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, TValue)) Implements IEnumerable(Of KeyValuePair(Of String, TValue)).GetEnumerator
        Throw New NotImplementedException()
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Items enumerated this way are the cache's own KeyValuePair(Of String, Object) entries,
        ' not typed TValue pairs.
        Return DirectCast(_memCache, IEnumerable).GetEnumerator()
    End Function
End Class
