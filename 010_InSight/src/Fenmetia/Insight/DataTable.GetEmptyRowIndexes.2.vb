' Lazily yields the positions of empty rows in a DataTable, optionally stopping at an inclusive
' row index.
Option Explicit On
Option Infer On
Option Strict On

Namespace Fenmetia.Insight

    Friend Module DataTable_GetEmptyRowIndexes
        <System.Runtime.CompilerServices.Extension>
        Public Function GetEmptyRowIndexes(datatable As Data.DataTable, Optional upToIndex As Integer = Integer.MaxValue) As IEnumerable(Of Integer)
            Dim rows As IEnumerable(Of DataRow) = datatable.Rows.Cast(Of DataRow)()
            ' The bound is inclusive, so upToIndex 4 takes rows 0–4. The default skips Take, which
            ' avoids overflowing MaxValue + 1.
            If upToIndex < Integer.MaxValue Then rows = rows.Take(upToIndex + 1)

            Return rows _
                .Where(Function(dr) dr.IsEmpty()) _
                .Select(Function(dr) datatable.Rows.IndexOf(dr))
        End Function
    End Module

End Namespace
