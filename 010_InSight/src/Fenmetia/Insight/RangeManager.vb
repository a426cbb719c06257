' Tests whether two ranges overlap, returning False when either is Nothing.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public Class RangeManager
        Public Shared Function RangeInRange(ByVal range As IRange, ByVal inRange As IRange) As Boolean

            If range Is Nothing OrElse inRange Is Nothing Then
                Return False
            Else
                ' True when both the row spans and the column spans overlap, ends included: rows
                ' 1-5 and 5-9 share row 5, so they count.
                Return (range.RowFirst <= inRange.RowLast) AndAlso
                   (range.ColumnFirst <= inRange.ColumnLast) AndAlso
                   (range.RowLast >= inRange.RowFirst) AndAlso
                   (range.ColumnLast >= inRange.ColumnFirst)

            End If

        End Function
    End Class
End Namespace
