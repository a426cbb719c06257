' Sums the ColumnWidth of each column in a range, so widths 8.43 and 10 give 18.43; a zero-column
' range gives 0.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
Public Module IRange_TotalColumnWidth

    <Extension>
    Public Function TotalColumnWidth(ByVal range As IRange) As Double
        Return Enumerable.Range(1, range.ColumnCount).Select(Function(columnIndex) range.Columns(columnIndex).ColumnWidth).Sum
    End Function

End Module
End Namespace
