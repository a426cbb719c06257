' Keeps a thread-safe keyed cache whose values a factory produces lazily, and replaces an entry
' when the CachePolicy deems it stale. A ReaderWriterLockSlim guards the dictionary. A lookup
' takes a read lock, and a miss takes the write lock, rechecks the entry and stores a new
' LazyCacheItem. The factory runs outside the lock, on the first read of the item's Value, and
' Lazy runs it once per item. Keys and Values return array snapshots taken under the read lock.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Public Class LazyCache(Of TKey, TValue)
    Private ReadOnly _lock As ReaderWriterLockSlim = New ReaderWriterLockSlim()
    Private ReadOnly _dictionary As Dictionary(Of TKey, LazyCacheItem(Of TValue)) = New Dictionary(Of TKey, LazyCacheItem(Of TValue))()

    ''' <summary>
    ''' These counters are updated with Interlocked in GetOrAdd. A lookup that misses counts as a
    ''' miss even if another thread fills the entry before the write lock is taken.
    ''' </summary>
    Private _hits As Integer
    Private _misses As Integer

    ''' <summary>Lookups GetOrAdd answered from a fresh entry (for the diagnostics counters).</summary>
    Public ReadOnly Property Hits As Integer
        Get
            Return _hits
        End Get
    End Property

    ''' <summary>Lookups GetOrAdd found no fresh entry for.</summary>
    Public ReadOnly Property Misses As Integer
        Get
            Return _misses
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            _lock.EnterReadLock()
            Try
                Return _dictionary.Count
            Finally
                _lock.ExitReadLock()
            End Try
        End Get
    End Property

    Public ReadOnly Property Keys As IReadOnlyCollection(Of TKey)
        Get
            _lock.EnterReadLock()
            Try
                Return Array.AsReadOnly(_dictionary.Keys.ToArray())
            Finally
                _lock.ExitReadLock()
            End Try
        End Get
    End Property

    Public ReadOnly Property Values As IReadOnlyCollection(Of LazyCacheItem(Of TValue))
        Get
            _lock.EnterReadLock()
            Try
                Return Array.AsReadOnly(_dictionary.Values.ToArray())
            Finally
                _lock.ExitReadLock()
            End Try
        End Get
    End Property

    Public Sub Clear()
        _lock.EnterWriteLock()
        Try
            _dictionary.Clear()
        Finally
            _lock.ExitWriteLock()
        End Try
    End Sub

    Public Function RemoveAll(match As Predicate(Of LazyCacheItem(Of TValue))) As Integer
        Dim keysToRemove() As TKey
        Dim removed As Integer = 0

        Try
            _lock.EnterReadLock()

            ' The predicate receives each item, not its key, and runs under the read lock. Removal
            ' then happens under a separate write lock.
            keysToRemove = _dictionary.Where(Function(item) match(item.Value)).[Select](Function(item) item.Key).ToArray()
            removed = keysToRemove.Count

        Finally
            _lock.ExitReadLock()
        End Try

        If removed > 0 Then
            Try
                _lock.EnterWriteLock()
                For Each key In keysToRemove
                    _dictionary.Remove(key)
                Next
            Finally
                _lock.ExitWriteLock()
            End Try
        End If

        Return removed
    End Function

    Public Function GetOrAdd(key As TKey, cachePolicy As CachePolicy, valueFactory As Func(Of TValue)) As TValue
        Dim item As LazyCacheItem(Of TValue) = Nothing
        Dim cachedHit As Boolean = False

        _lock.EnterReadLock()
        Try
            cachedHit = _dictionary.TryGetValue(key, item) AndAlso Not IsCacheItemExpired(item, cachePolicy)
        Finally
            _lock.ExitReadLock()
        End Try

        If cachedHit Then Interlocked.Increment(_hits) Else Interlocked.Increment(_misses)
        If Not cachedHit Then
            _lock.EnterWriteLock()
            Try
                ' The recheck stops two threads that both missed from each replacing the item, so
                ' the waiting threads share one item and one factory call.
                If Not _dictionary.TryGetValue(key, item) OrElse IsCacheItemExpired(item, cachePolicy) Then
                    item = New LazyCacheItem(Of TValue)(cachePolicy.Timestamp, valueFactory)
                    _dictionary(key) = item
                End If
            Finally
                _lock.ExitWriteLock()
            End Try
        End If

        ' Reading Value here, after the lock is released, runs the factory on first access. A
        ' factory exception is cached by Lazy and rethrown for this entry until it is replaced.
        Return item.Value
    End Function

    Private Function IsCacheItemExpired(item As LazyCacheItem(Of TValue), cachePolicy As CachePolicy) As Boolean
        ' With MaxAge set to TimeSpan.MinValue, any item older than the policy's Timestamp is
        ' stale. Otherwise an item is stale when its age exceeds MaxAge. For example, an item
        ' stamped 12:00:00 with a policy at 12:00:10 and a MaxAge of 5 s is 10 s old, and 10 s > 5
        ' s, so it is rebuilt.
        If cachePolicy.MaxAge = TimeSpan.MinValue Then
            Return item.Timestamp < cachePolicy.Timestamp
        Else
            Return cachePolicy.Timestamp - item.Timestamp > cachePolicy.MaxAge
        End If
    End Function
End Class
