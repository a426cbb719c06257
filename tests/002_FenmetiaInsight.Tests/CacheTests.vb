''' <summary>
''' The per-connection caches of the data engine: a value is built once per key while it is fresh
''' under the request's cache policy, and keys are the hash of what the request appends.
''' </summary>
Public Class CacheTests

    ''' <summary>
    ''' Both of the first two calls use one policy with a fixed stamp. The second call finds the
    ''' item fresh and does not run its builder.
    ''' </summary>
    <Fact>
    Public Sub GetOrAdd_BuildsOnceWhileFresh_AndAgainAfterARefreshStarts()
        Dim cache As New LazyCache(Of String, Integer)
        Dim builds = 0
        Dim policy As New CachePolicy With {.Timestamp = New Date(2026, 1, 1, 12, 0, 0)}

        ' Interlocked.Increment returns the new count, so each build's value is the number of
        ' builds so far: 1 at first, then 2 after the refresh.
        Assert.Equal(1, cache.GetOrAdd("q", policy, Function() Threading.Interlocked.Increment(builds)))
        Assert.Equal(1, cache.GetOrAdd("q", policy, Function() Threading.Interlocked.Increment(builds)))
        Assert.Equal(1, builds)

        ' A later refresh (a policy stamped after the item) makes the item stale.
        Dim refresh As New CachePolicy With {.Timestamp = policy.Timestamp.AddSeconds(1)}
        ' The refresh is stamped one second after the item, so the item counts as stale and is
        ' rebuilt.
        Assert.Equal(2, cache.GetOrAdd("q", refresh, Function() Threading.Interlocked.Increment(builds)))
        Assert.Equal(2, builds)
    End Sub

    <Fact>
    Public Sub GetOrAdd_WithMaxAge_KeepsItemsUpToThatAge()
        Dim cache As New LazyCache(Of String, String)
        Dim start = New Date(2026, 1, 1, 12, 0, 0)
        cache.GetOrAdd("q", New CachePolicy With {.Timestamp = start}, Function() "first")

        ' At exactly three minutes, with a MaxAge of three minutes, the item is still kept, so the
        ' age limit includes its boundary.
        Dim within As New CachePolicy With {.Timestamp = start.AddMinutes(3), .MaxAge = TimeSpan.FromMinutes(3)}
        Assert.Equal("first", cache.GetOrAdd("q", within, Function() "second"))

        ' At five minutes the item is older than MaxAge, so the builder runs and its value
        ' replaces the old one.
        Dim beyond As New CachePolicy With {.Timestamp = start.AddMinutes(5), .MaxAge = TimeSpan.FromMinutes(3)}
        Assert.Equal("second", cache.GetOrAdd("q", beyond, Function() "second"))
    End Sub

    <Fact>
    Public Sub RemoveAll_DropsTheMatchingItems()
        Dim cache As New LazyCache(Of String, Integer)
        Dim policy As New CachePolicy
        cache.GetOrAdd("a", policy, Function() 1)
        cache.GetOrAdd("b", policy, Function() 2)

        ' RemoveAll takes a predicate on the stored item and returns how many items it dropped.
        ' Only key b held 2.
        Assert.Equal(1, cache.RemoveAll(Function(item) item.Value = 2))
        Assert.Equal({"a"}, cache.Keys.ToArray())
    End Sub

    <Fact>
    Public Sub CacheKeyBuilder_KeysFollowTheValuesAndTheProvidersCase()
        ' Keys match for the same values in the same order and differ when any value differs.
        ' Letter case changes the key only when caseInsensitive is False.
        Assert.Equal(Key(False, "SELECT 1", 2), Key(False, "SELECT 1", 2))
        Assert.NotEqual(Key(False, "SELECT 1", 2), Key(False, "SELECT 1", 3))
        Assert.NotEqual(Key(False, "select 1"), Key(False, "SELECT 1"))
        Assert.Equal(Key(True, "select 1"), Key(True, "SELECT 1"))
    End Sub

    <Fact>
    Public Sub SetSource_FollowsASourceThatAlreadyHoldsAValue()
        Dim source As New ReactiveValue(Of String)("a", Nothing)
        Dim target As New ReactiveValue(Of String)
        ' The combiner gets the source's value and the target's current one. The existing value is
        ' taken at once, and Nothing & "a" gives "a". Each later change is appended, giving "ab".
        target.SetSource(Of String)(source, Function(sourceValue, current) current & sourceValue)
        Assert.Equal("a", target.Value)

        source.Value = "b"
        Assert.Equal("ab", target.Value)
    End Sub

    ''' <summary>
    ''' Appends the values in order and reads the key before the builder is disposed.
    ''' </summary>
    Private Shared Function Key(caseInsensitive As Boolean, ParamArray values() As Object) As String
        Using builder As New CacheKeyBuilder(caseInsensitive)
            For Each value In values
                builder.Append(value)
            Next
            Return builder.ToString()
        End Using
    End Function

End Class
