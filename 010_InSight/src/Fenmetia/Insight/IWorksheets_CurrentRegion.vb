Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
''' <summary>
''' Adds an extension method that reports whether a worksheet collection holds a sheet with the
''' given name.
''' </summary>
Public Module IWorksheets_CurrentRegion

    ''' <summary>
    ''' The attribute lets callers write target.ContainsX(name) on any IWorksheets value.
    ''' </summary>
    <Extension()>
    Public Function ContainsX(ByVal target As IWorksheets, ByVal sheetName As String) As Boolean
        ' Walks the sheets in order and returns on the first match, so an empty collection returns
        ' False.
        For Each worksheet As IWorksheet In target
            ' Comparison is case-insensitive. A sheetName of Nothing matches no sheet.
            If worksheet.Name.Equals(sheetName, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
End Namespace
