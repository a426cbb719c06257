Imports Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight
Public Module IRange_ContainsHiddenCells

  '<summary>
  'Returns true if the Excel Range contains hidden cells.
  '</summary>
  '<param name="range">Excel Range to evaluate for hidden cells.</param>
  <Runtime.CompilerServices.Extension()>
  Public Function ContainsHidenCells(range As IRange) As Boolean

    If range Is Nothing Then Throw New ArgumentNullException(NameOf(range))

    ' Several cells are compared by total count against the visible count.
    If (range.Count > 1) Then
      Try
        Return range.Count > range.SpecialCells(xlCellType.xlCellTypeVisible, xlSpecialCellsValue.xlTextValues + xlSpecialCellsValue.xlNumbers + xlSpecialCellsValue.xlLogical + xlSpecialCellsValue.xlErrors).Count
      Catch
        ' No visible cells were found, so every cell in the range is hidden.
        Return True
      End Try
    Else
      ' A single cell can be hidden only through its row or its column.
      Return range.EntireRow.Hidden OrElse range.EntireColumn.Hidden
    End If
  End Function

End Module
End Namespace
