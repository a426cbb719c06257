Imports System.Collections.Concurrent
Imports System.Threading.Thread

''' <summary>
''' Flyweight, autoexpiring cache of reactive values. TKey = Identifier of object. TValue = object being cached
''' </summary>
Public Class ReactiveCache(Of TKey, TValue)
    Implements IReactiveCache(Of TKey, TValue)
    Public Sub New()
        Me.New(Nothing)
    End Sub
    ''' <summary>
    ''' With no comparer, the dictionary uses the default equality for TKey.
    ''' </summary>
    Public Sub New(comparer As IEqualityComparer(Of TKey))
        If comparer IsNot Nothing Then
            _dictionary = New Concurrent.ConcurrentDictionary(Of TKey, ReactiveValue(Of TValue))(comparer)
        Else
            _dictionary = New Concurrent.ConcurrentDictionary(Of TKey, ReactiveValue(Of TValue))
        End If
    End Sub

    Public ReadOnly Property Item(key As TKey) As IReactiveValue(Of TValue)
        Get
            ' Reads without creating, so a missing key throws KeyNotFoundException, unlike
            ' GetItem.
            Return Dictionary(key)
        End Get
    End Property

    Public Function ContainsError() As Boolean Implements IReactiveCache(Of TKey, TValue).ContainsError
        ' Scans every entry on each call.
        Return Dictionary.Values.Where(Function(item) item.Error IsNot Nothing).Any()
    End Function

    Public Function ContainsKey(key As TKey, effectiveFrom As Date) As Boolean Implements IReactiveCache(Of TKey, TValue).ContainsKey
        Dim item As ReactiveValue(Of TValue) = Nothing
        ' An absent key returns False without adding an entry. A present key goes through the
        ' overridable freshness rule.
        If Dictionary.TryGetValue(key, item) Then
            Return Not IsNullOrExpired(key, item, effectiveFrom)
        End If
        Return False
    End Function

    Public Function ContainsValue(value As TValue) As Boolean Implements IReactiveCache(Of TKey, TValue).ContainsValue
        Return Dictionary.Values.Where(Function(item) Object.Equals(item.Value, value)).Any
    End Function

    Public Sub SetError(key As TKey, [error] As Exception, effectiveFrom As Date) Implements IReactiveCache(Of TKey, TValue).SetError
        ' The value becomes Nothing with the error attached. Assigning Value still signals the
        ' item's WaitHandle, so waiters are released on errors too.
        SetValue(key, Nothing, effectiveFrom, [error], False)
    End Sub

    Public Sub SetValue(key As TKey, value As TValue, effectiveFrom As Date) Implements IReactiveCache(Of TKey, TValue).SetValue
        SetValue(key, value, effectiveFrom, Nothing, False)
    End Sub

    Public Overridable Sub SetValue(key As TKey, value As TValue, effectiveFrom As Date, [error] As Exception, resetWaitHandle As Boolean)
        ' GetItem creates the entry if needed, so setting a value for a new key adds it.
        With GetItem(key)
            ' The observable is dropped first, so subscriptions made after this update get a fresh
            ' one.
            If resetWaitHandle Then
                .ClearObservable()
            End If
            .EffectiveFrom = effectiveFrom
            .Error = [error]
            ' Value is assigned last, after date and error, so when its setter signals waiters
            ' both are already in place.
            .Value = value
            If resetWaitHandle Then
                ' Runs after the Value setter has signalled, so with resetWaitHandle the handle
                ' ends unsignalled.
                .WaitHandle.Reset()
            End If
        End With
    End Sub

    Public Sub SetSource(Of TSource)(key As TKey, source As IReactiveValue(Of TSource), calculationAction As Func(Of TSource, TValue, TValue)) Implements IReactiveCache(Of TKey, TValue).SetSource
        GetItem(key).SetSource(Of TSource)(source, calculationAction)
    End Sub

    Public Overridable Sub ExpireAllValues() Implements IReactiveCache(Of TKey, TValue).ExpireAllValues
        For Each item As ReactiveValue(Of TValue) In Dictionary.Values
            ' Assigning Nothing to a Date? clears it, so the default IsNullOrExpired treats every
            ' item as expired.
            item.EffectiveFrom = Nothing
        Next
    End Sub

    Public Overridable Function GetStatistics() As IDictionary(Of String, Integer) Implements IReactiveCache(Of TKey, TValue).GetStatistics
        Return New Dictionary(Of String, Integer) From {
            {"Item Count", Dictionary.Count}
        }
    End Function


    Public Function TrySetInitialValue(key As TKey, value As TValue, effectiveFrom As Date) As Boolean Implements IReactiveCache(Of TKey, TValue).TrySetInitialValue
        Dim item As ReactiveValue(Of TValue) = GetItem(key)
        ' The item's SyncRoot makes the check and set atomic per key. Example: an item dated 10:00
        ' and a call with 11:00 sets the value and returns True. A second call with 11:00 finds
        ' 11:00 < 11:00 false and returns False.
        SyncLock item.SyncRoot
            If IsNullOrExpired(key, item, effectiveFrom) Then
                SetValue(key, value, effectiveFrom, Nothing, True)
                Return True
            End If
        End SyncLock
        Return False
    End Function

    Private _dictionary As Concurrent.ConcurrentDictionary(Of TKey, ReactiveValue(Of TValue))

    ''' <summary>
    ''' Gets the underlying concurrent dictionary
    ''' </summary>
    Protected ReadOnly Property Dictionary As Concurrent.ConcurrentDictionary(Of TKey, ReactiveValue(Of TValue))
        Get
            Return _dictionary
        End Get
    End Property

    Protected Overridable Function IsNullOrExpired(key As TKey, item As ReactiveValue(Of TValue), effectiveFrom As Date) As Boolean
        If item IsNot Nothing AndAlso item.EffectiveFrom.HasValue Then
            ' Only an older date expires an item. A date equal to effectiveFrom counts as fresh,
            ' and an item with no date is always expired.
            Return item.EffectiveFrom.Value < effectiveFrom
        End If
        Return True
    End Function

    ''' <summary>
    ''' Factory hook used by GetItem. Derived caches override it to prepare new items.
    ''' </summary>
    Protected Overridable Function CreateItem(key As TKey) As ReactiveValue(Of TValue)
        Return New ReactiveValue(Of TValue)
    End Function

    Protected Function GetItem(key As TKey) As ReactiveValue(Of TValue)
        ' GetOrAdd creates the item on first access to a key and returns the existing one
        ' afterwards.
        Return Dictionary.GetOrAdd(key, AddressOf CreateItem)
    End Function
End Class
