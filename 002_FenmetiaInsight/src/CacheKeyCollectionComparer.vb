' Compares key collections element by element in order, using CacheKeyComparer so string keys
' follow the chosen case rule. The per-key hashes are combined into one order-sensitive hash.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Public Class CacheKeyCollectionComparer
    Implements IEqualityComparer(Of CacheKeyCollection)

    Private _cacheKeyComparer As IEqualityComparer(Of ICacheKey(Of Object))

    Public Sub New(caseSensitive As Boolean)
        _cacheKeyComparer = New CacheKeyComparer(caseSensitive)
    End Sub

    Public Overloads Function Equals(x As CacheKeyCollection, y As CacheKeyCollection) As Boolean Implements IEqualityComparer(Of CacheKeyCollection).Equals
        Return x.SequenceEqual(y, _cacheKeyComparer)
    End Function

    Public Overloads Function GetHashCode(obj As CacheKeyCollection) As Integer Implements IEqualityComparer(Of CacheKeyCollection).GetHashCode
        Dim hashCode As Integer

        For Each key As ICacheKey(Of Object) In obj
            ' Each step mixes the running hash by shifting it left 17 and right 23, then XORs in
            ' the key's hash. An empty collection hashes to 0.
            hashCode = (hashCode << 17 Xor hashCode >> 23 Xor _cacheKeyComparer.GetHashCode(key))
        Next

        Return hashCode
    End Function

End Class
