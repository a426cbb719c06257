Imports Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight
Public Module IWorkSheet_ActualUsedRange

  '====================================================================================================
  '-   Returns the used range on the Excel worksheet and makes sure it's valid (sometimes the object
  '    keeps track of columns completely out of the realm of sanity).
  '====================================================================================================
  <System.Runtime.CompilerServices.Extension()>
  Public Function ActualUsedRange(sheet As IWorksheet) As IRange

    ' Intersecting with the sheet's cells keeps the used range within the sheet's real bounds.
    Return sheet.Cells.Intersect(sheet.UsedRange)

  End Function

End Module
End Namespace
