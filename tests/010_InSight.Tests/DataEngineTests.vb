Imports System.Diagnostics
Imports System.Threading.Tasks

''' <summary>
''' The data engine: list requests run as SQL on the connection's provider (the local PostgreSQL
''' database), cached per connection, queued by priority.
''' </summary>
<Collection("Insight")>
Public Class DataEngineTests

    Public Sub New()
        ' The Excel provider is set up through TestSetup.Application before the configuration
        ' loads; the value itself is not used.
        Dim unused = TestSetup.Application
        TestSetup.LoadConfiguration()
    End Sub

    <Fact>
    Public Sub ListRequest_RunsItsQueryWithTheArguments_AndServesARepeatFromTheCache()
        Dim engine As New LocalDataEngine
        Dim first = engine.ExecuteQueryAsync(New ExecuteListRequest(List("Customers"), Arguments("North"), Connection(), Nothing, Nothing, Nothing)).Result
        ' Same list, arguments and connection on one engine: the second result shares the first's
        ' Table, and one completed query shows it came from the cache.
        Dim again = engine.ExecuteQueryAsync(New ExecuteListRequest(List("Customers"), Arguments("North"), Connection(), Nothing, Nothing, Nothing)).Result

        Assert.Equal({"Alpha Ltd", "Gamma Inc"}, first.ToTable().Rows.Cast(Of DataRow).Select(Function(row) CStr(row("name"))))
        Assert.Same(first.Table, again.Table)
        Assert.Equal(1, engine.GetQueryCacheStatistics()("Completed Queries"))
    End Sub

    <Fact>
    Public Sub InsightFunction_GivesTheValueOfItsQueryForTheArguments()
        ' REGIONBALANCE comes from the loaded configuration; for "South" the query's value is 0.
        Assert.Equal(1510.5, CDbl(Execute.ExecuteFunction("REGIONBALANCE", Arguments("North"))))
        Assert.Equal(0.0, CDbl(Execute.ExecuteFunction("REGIONBALANCE", Arguments("South"))))
    End Sub

    <Fact>
    Public Sub ListRequest_WithOtherArguments_RunsAgain()
        Dim engine As New LocalDataEngine
        Dim north = engine.GetDataTable(New ExecuteListRequest(List("Customers"), Arguments("North"), Connection(), Nothing, Nothing, Nothing))
        ' The cache is keyed by arguments too: North gives two rows, while South runs its own
        ' query and starts with Beta plc.
        Dim south = engine.GetDataTable(New ExecuteListRequest(List("Customers"), Arguments("South"), Connection(), Nothing, Nothing, Nothing))

        Assert.Equal(2, north.Rows.Count)
        Assert.Equal("Beta plc", CStr(south.Rows(0)("name")))
    End Sub

    <Fact>
    Public Sub ARefresh_RunsTheQueriesAgain_OnceForTheWholeRefresh()
        Dim engine As New LocalDataEngine
        Dim before = engine.ExecuteQueryAsync(New ExecuteListRequest(List("Customers"), Arguments("West"), Connection(), Nothing, Nothing, Nothing)).Result
        ' The 20 ms pause separates the moment the first result was cached from the start of the
        ' refresh.
        Threading.Thread.Sleep(20)
        RefreshTracker.BeginRefreshTracking()
        Try
            Dim during = engine.ExecuteQueryAsync(New ExecuteListRequest(List("Customers"), Arguments("West"), Connection(), Nothing, Nothing, Nothing)).Result
            Dim again = engine.ExecuteQueryAsync(New ExecuteListRequest(List("Customers"), Arguments("West"), Connection(), Nothing, Nothing, Nothing)).Result

            ' Inside a refresh, the first request runs the query again (a new Table), and the
            ' repeat is served from that new result.
            Assert.NotSame(before.Table, during.Table)
            Assert.Same(during.Table, again.Table)
        Finally
            ' Tracking ends in Finally so that a failed assertion does not leave a refresh running
            ' for later tests.
            RefreshTracker.EndRefreshTracking()
        End Try
    End Sub

    <Fact>
    Public Sub Reset_EmptiesTheCache()
        Dim engine As New LocalDataEngine
        Dim first = engine.ExecuteQueryAsync(New ExecuteListRequest(List("Customers"), Arguments("East"), Connection(), Nothing, Nothing, Nothing)).Result
        ' Reset drops the cached tables, so the same request runs its query again.
        engine.Reset()
        Dim again = engine.ExecuteQueryAsync(New ExecuteListRequest(List("Customers"), Arguments("East"), Connection(), Nothing, Nothing, Nothing)).Result

        Assert.NotSame(first.Table, again.Table)
    End Sub

    <Fact>
    Public Sub HighPriorityRequest_RunsWhileTheQueueIsFull()
        Dim engine As New LocalDataEngine
        ' Fill every worker of the queue with slow queries, and queue one more behind them.
        Dim workers = Math.Max(AppSettingshelpers.ConnectionThrottle, Environment.ProcessorCount)
        Dim watch = Stopwatch.StartNew()
        Dim slow = Enumerable.Range(0, workers + 1).
            Select(Function(i) engine.ExecuteQueryAsync(New ExecuteListRequest(List("Slow"), Arguments(i.ToString()), Connection(), Nothing, Nothing, Nothing))).ToList()
        Dim queued = slow.Last()

        ' Marked High, it does not wait behind the queued slow query, so it finishes while that
        ' query is still incomplete.
        Dim high As New ExecuteListRequest(List("Customers"), Arguments("South"), Connection(), Nothing, Nothing, Nothing) With {.Priority = QueryPriority.High}
        Dim result = engine.GetDataTable(high)

        Assert.Equal("Beta plc", CStr(result.Rows(0)("name")))
        Assert.False(queued.IsCompleted, "the high-priority request waited for the queue")
        ' All slow queries must finish before the elapsed time is checked.
        Task.WaitAll(slow.ToArray())
        ' Two rounds of 1.5 s: the last query had to wait for a worker.
        Assert.True(watch.Elapsed > TimeSpan.FromSeconds(2.9), "the queue ran more queries at once than it has workers")
    End Sub

End Class
