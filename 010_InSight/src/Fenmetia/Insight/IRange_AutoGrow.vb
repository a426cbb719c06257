' Widens columns to fit their content without ever narrowing them: a multi-column range recurses
' into each single column, which autofits and then restores its previous width if autofit shrank
' it.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
Public Module IRange_AutoGrow

    <Extension>
    Public Sub AutoGrowX(ByVal range As IRange)
        Dim originalWidth As Double = range.ColumnWidth
        If range.ColumnCount > 1 Then
            For index As Integer = 1 To range.ColumnCount
                range.Columns(index).AutoGrowX()
            Next
        Else
            range.AutoFit()
            If range.ColumnWidth < originalWidth Then
                range.ColumnWidth = originalWidth
            End If
        End If
    End Sub

End Module
End Namespace
