' Finds a worksheet's highest row and column index, preferring a MaxRowIndex or MaxColIndex
' property that reflection finds on the object's runtime type, and otherwise counting cells
' through the IWorksheet interface.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IWorksheet_MaxRowsAndCols

    <Extension>
    Public Function MaxRowIndex(ByVal target As IWorksheet) As Integer
        Dim rangeCountAlias As Integer
        If target.GetType.GetProperty("MaxRowIndex") Is Nothing Then
            ' This fallback runs when the runtime type has no such property; MaxColIndex does the
            ' same through EntireRow.
            rangeCountAlias = target.Cells(1, 0).EntireColumn.Rows(0).Count
        Else
            rangeCountAlias = CInt(target.GetType.GetProperty("MaxRowIndex").GetValue(target, Nothing))
        End If
        Return rangeCountAlias
    End Function

    <Extension>
    Public Function MaxColIndex(ByVal target As IWorksheet) As Integer
        Dim rangeCountAlias As Integer
        If target.GetType.GetProperty("MaxColIndex") Is Nothing Then
            rangeCountAlias = target.Cells(1, 0).EntireRow.Columns(0).Count
        Else
            rangeCountAlias = CInt(target.GetType.GetProperty("MaxColIndex").GetValue(target, Nothing))
        End If
        Return rangeCountAlias
    End Function

End Module
End Namespace
