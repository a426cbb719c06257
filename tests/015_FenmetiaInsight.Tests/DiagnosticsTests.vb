Imports ExcelDna.Integration

''' <summary>
''' The diagnostics counters (CountersDialog): a configured function's call is a miss of the data
''' engine's result cache and leaves an entry; the same call again is a hit.
''' </summary>
<Collection("AddIn")>
Public Class DiagnosticsTests

    <Fact>
    Public Sub A_function_call_and_its_cache_hit_show_in_the_counters()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim regionBalance = ExcelIntegration.Functions("REGIONBALANCE")
        Dim hits = CachePerformance.TotalCacheHits, misses = CachePerformance.TotalCacheMisses, entries = CachePerformance.TotalCacheEntries
        Dim region = "Nowhere " & Guid.NewGuid().ToString("N")

        regionBalance.DynamicInvoke(region)
        regionBalance.DynamicInvoke(region)

        MenuItems.Diagnostics_Command()
        Dim counters = CountersDialog.Instance()
        Try
            For i = 1 To 4
                counters.UpdateStats()
            Next
            Assert.Equal((hits + 1).ToString(), counters.HitsTextBox.Text)
            Assert.Equal((misses + 1).ToString(), counters.MissesTextBox.Text)
            Assert.Equal((entries + 1).ToString(), counters.EntriesTextBox.Text)
        Finally
            counters.Close()
        End Try
    End Sub

End Class
