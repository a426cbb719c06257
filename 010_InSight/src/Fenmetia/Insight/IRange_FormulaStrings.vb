Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
Public Module IRange_FormulaStrings

  '<summary>
  'Safely retrieves the formulas on a range.  Gets rid of the Nothing issue with Areas.
  '</summary>
  <Extension()>
  Public Function FormulaStrings(ByVal target As IRange) As IEnumerable(Of String)
    If target.Areas.Count = 1 Then
      Return target.ToArrayFormulas.ToEnumerable(Of String)()
    Else
      Dim strings As IEnumerable(Of String) = Nothing

      ' Areas are sorted by column and then row, so the output does not depend on the order of the
      ' selection.
      For Each area In (From r As IRange In target.Areas Order By r.Column, r.Row)
        If strings Is Nothing Then
          strings = area.ToArrayFormulas.ToEnumerable(Of String)()
        Else
          strings = strings.Concat(area.ToArrayFormulas.ToEnumerable(Of String)())
        End If
      Next

      Return strings
    End If

  End Function

End Module
End Namespace
