Imports Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight
Public Module IRange_IsEntirelyWithin

  '<summary>
  'Returns true if the Excel range is entirely within the specified Excel range. Useful
  'if you're inserting rows and want to know if the inserted row is going to expand or
  'push down the data range.
  '</summary>
  '<param name="target">Excel object to evaluate</param>
  '<param name="range">Range to compare with </param>
  <System.Runtime.CompilerServices.Extension()>
  Public Function IsEntirelyWithin(target As IRange, range As IRange) As Boolean

    ' A missing range on either side counts as not within.
    If range Is Nothing OrElse target Is Nothing Then Return False
    ' All bounds are inclusive, so a range is within itself. Example: B2:C3 is within A1:D4.
    Return target.ColumnFirst >= range.ColumnFirst AndAlso target.ColumnLast <= range.ColumnLast _
        AndAlso target.RowFirst >= range.RowFirst AndAlso target.RowLast <= range.RowLast

  End Function

End Module
End Namespace
