' Removes an item from a names collection by equality.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight.Configuration
Public Module INames_Remove

    <Extension>
    Public Sub Remove(target As INames, item As IName)
        Dim count = target.Count
        ' Only the first match is removed. The method returns right after RemoveAt, so the shifted
        ' indexes are never read; with no match, nothing changes.
        For index As Integer = 0 To count - 1
            Dim currentItem = target.Item(index)
            If currentItem.Equals(item) Then
                target.RemoveAt(index)
                Return
            End If
        Next
    End Sub

End Module
End Namespace
