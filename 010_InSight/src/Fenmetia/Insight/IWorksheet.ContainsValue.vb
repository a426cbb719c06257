Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Module IWorksheet_ContainsValue

        '''<summary>
        '''Checks for a value in the given sheet.  If onlyInsightFormulas is true, then it checks for a value within LI the formulas only.
        '''</summary>
        <Extension>
        Public Function ContainsValue(sheet As IWorksheet, value As Object, onlyInsightFormulas As Boolean) As Boolean
            ' Only cells holding formulas are searched, area by area, and a sheet with no formulas
            ' returns False. Otherwise the whole used range is searched.
            If onlyInsightFormulas Then
                Dim cellsWithFormulas = sheet.UsedRange.GetCellsWithFormulas(True)
                If cellsWithFormulas IsNot Nothing Then
                    For Each area In cellsWithFormulas.Areas
                        If area.ContainsValue(value, False, True) Then
                            Return True
                        End If
                    Next
                End If
                Return False
            Else
                Return sheet.UsedRange.ContainsValue(value, False, False)
            End If
        End Function

    End Module

End Namespace
