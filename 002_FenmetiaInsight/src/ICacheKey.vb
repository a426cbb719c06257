''' <summary>
''' One value of a cache key, compared through CacheKeyComparer.
''' </summary>
Public Interface ICacheKey(Of T)
    Property Value As T
End Interface
