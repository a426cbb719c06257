Imports Fenmetia.Insight
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Reflection

Namespace Fenmetia.Insight
Public Module IWorkbook_Extensions

    ''' <summary>
    ''' Returns true if any Insight formulas is in the workbook, checked across all sheets.
    ''' </summary>
    ''' <param name="target">Reference to workbook.</param>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function IsInsightWorkbook(ByVal target As IWorkbook) As Boolean
        Dim rvalHasFormula As Boolean = False

        For Each worksheet As IWorksheet In target.Worksheets


            ' All Insight functions are searched for.
            For Each func As Configuration.[Function] In Configuration.FunctionManager.Functions

                ' Partial, case-insensitive match in formulas, so a function name inside a longer
                ' text also counts.
                If worksheet.UsedRange.Find(func.Name, Nothing, xlFindLookIn.xlFormulas, xlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlNext, False, False, Nothing) IsNot Nothing Then
                    rvalHasFormula = True
                    Exit For
                End If
            Next
            ' Stops at the first sheet that has a hit.
            If rvalHasFormula Then Exit For
        Next
        Return rvalHasFormula
    End Function

    ''' <summary>
    ''' Returns true if the workbook has not yet been saved with a file name.
    ''' </summary>
    ''' <param name="target">Reference to workbook.</param>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function IsNew(ByVal target As IWorkbook) As Boolean
        Dim rvalNew As Boolean = False

        ' Path stays empty until the workbook is saved to a file.
        If String.IsNullOrEmpty(target.Path) Then
            rvalNew = True
        End If

        Return rvalNew
    End Function

    ''' <summary>
    ''' Removes lookup buttons throughout the workbook, non-recurivesly, for the WorkbookExtensions.RemoveLookupButtons method.
    ''' </summary>
    ''' <param name="target">Target workbook.</param>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub RemoveLookupButtonsX(ByVal target As IWorkbook)
        ' Indexes from 0, matching this Worksheets interface.
        For index As Integer = 0 To target.Worksheets.Count - 1
            IRange_lookupButtons.RemoveLookupButton(target.Worksheets(index))
        Next
    End Sub

End Module
End Namespace
