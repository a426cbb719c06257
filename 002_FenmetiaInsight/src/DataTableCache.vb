' Reports statistics for a cache of DataTables keyed by string: the entry count, plus row and cell
' totals summed across the cached tables.
Imports System
Imports System.Collections.Generic
Imports System.Data

Public Class DataTableCache
    Inherits ReactiveCache(Of String, DataTable)


    Public Overrides Function GetStatistics() As IDictionary(Of String, Integer)
        Dim stats As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
        stats.Add("Query Count", Me.Dictionary.Count)

        For Each key In Dictionary.Keys
            Dim item As DataTable = Me.GetItem(key).Value

            If item IsNot Nothing Then

                ' The totals are added only once a non-null table is seen, so they are absent when
                ' every entry is empty. For example, tables of 10×3 and 5×4 give 15 rows and
                ' 30+20=50 items.
                If stats.ContainsKey("Total Rows Returned from Queries") Then
                    stats("Total Rows Returned from Queries") += item.Rows.Count
                Else
                    stats.Add("Total Rows Returned from Queries", item.Rows.Count)
                End If

                If stats.ContainsKey("Total Items Returned from Queries") Then
                    stats("Total Items Returned from Queries") += item.Rows.Count * item.Columns.Count
                Else
                    stats.Add("Total Items Returned from Queries", item.Rows.Count * item.Columns.Count)
                End If

            End If
        Next

        Return stats
    End Function
End Class
