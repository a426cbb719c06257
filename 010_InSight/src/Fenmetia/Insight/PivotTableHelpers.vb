' Locates the pivot tables tied to an Insight unique id and removes their slicers. On a sheet, a
' table matches when its Tag equals the name manager's PivotTableRangeName or when the id parsed
' from its connection name equals the id. The workbook lookup repeats this for each sheet of the
' active workbook.
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration
Imports System.Text.RegularExpressions

Namespace Fenmetia.Insight
Public Class PivotTableHelpers

    Friend Shared Function GetPivotTable(ByVal uniqueId As String) As IPivotTable
        Dim pivotTable As IPivotTable = Nothing
        With ExcelProviders.Application.ActiveWorkbook
            For index As Integer = 0 To .Worksheets.Count - 1
                ' Sheets are searched in order, so a match on an earlier sheet wins; Nothing means
                ' no sheet had one.
                pivotTable = GetPivotTable(uniqueId, .Worksheets(index))
                If pivotTable IsNot Nothing Then Exit For
            Next
        End With
        Return pivotTable
    End Function

    Friend Shared Function GetPivotTable(ByVal uniqueId As String, ByVal worksheet As IWorksheet) As IPivotTable
        Dim rvalTable As IPivotTable = Nothing

        'Get the name instance
        Dim source As New NameManager(uniqueId, worksheet.Application)

        'Use cases: 1) connection needs to be refreshed again, 2) it's a PivotTable, 3) there is an existing pivot table on the sheet
        For index As Integer = worksheet.PivotTables().Count - 1 To 0 Step -1
            Dim pivotTable As IPivotTable = worksheet.PivotTables()(index)
            ' Tables are scanned from last to first, so the last matching table on the sheet is
            ' returned.
            If pivotTable.Tag = source.PivotTableRangeName OrElse GetUniqueIdFromConnection(pivotTable.PivotCache().WorkbookConnection) = uniqueId Then
                rvalTable = pivotTable
                Exit For
            End If
        Next

        Return rvalTable
    End Function

    Public Shared Sub DeletePivotTableSlicers(ByVal worksheet As IWorksheet)
        For Each source As NameManager In NameManager.GetNameManagers(worksheet)
            Dim pivotTable As IPivotTable = GetPivotTable(source.UniqueId, worksheet)
            If pivotTable IsNot Nothing AndAlso pivotTable.Slicers IsNot Nothing Then
                ' Deleting from the highest index down keeps the indices still to visit valid as
                ' slicers are removed.
                For index As Integer = pivotTable.Slicers.Count - 1 To 0 Step -1
                    With pivotTable.Slicers(index)
                        .Delete()
                    End With
                Next
            End If
        Next
    End Sub

    Friend Shared Function GetUniqueIdFromConnection(ByVal connection As IWorkbookConnection) As String
        If connection Is Nothing Then Return Nothing

        Dim uniqueId As String = Nothing

        ' Requires Insight followed by exactly 18 digits as a whole word:
        ' Insight123456789012345678 yields 123456789012345678, while a null connection or no match
        ' yields Nothing.
        Dim expr As New Regex("\b(Insight)(\d{18})\b")
        If expr.IsMatch(connection.Name) Then
            uniqueId = expr.Match(connection.Name).Groups(2).Value
        End If

        Return uniqueId
    End Function

End Class
End Namespace
