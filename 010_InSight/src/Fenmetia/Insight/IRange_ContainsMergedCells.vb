' Reports whether a range includes merged cells: a DBNull MergeCells value counts as true, and any
' other value is parsed from its text.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
Public Module IRange_ContainsMergedCells

    <Extension>
    Public Function ContainsMergedCellsX(ByVal range As IRange) As Boolean
        Dim rvalContainsMergedCells As Boolean = False

        If IsDBNull(range.MergeCells) Then
            'MultiArea/MultiCell
            rvalContainsMergedCells = True
        Else
            ' Text that does not parse as a Boolean leaves the result False.
            Boolean.TryParse(range.MergeCells.ToString, rvalContainsMergedCells)
        End If

        Return rvalContainsMergedCells
    End Function

End Module
End Namespace
