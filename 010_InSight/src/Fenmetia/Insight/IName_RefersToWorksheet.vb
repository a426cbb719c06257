Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight
Imports Fenmetia.Insight.Interfaces.Excel

#Region " Extensions "

Namespace Fenmetia.Insight
Public Module IName_RefersToWorksheet
    <Extension()> _
    Public Function RefersToWorksheet(target As IName) As IWorksheet
        ' When the name resolves to a live range, that range's sheet is returned directly; the
        ' text parsing below runs only when RefersToRange is Nothing.
        If target.RefersToRange IsNot Nothing Then
            Return target.RefersToRange.Worksheet
        End If

        ' Text without "!", error references such as =#REF!, and text ending in "!" return
        ' Nothing.
        If target.RefersTo.Contains("!") AndAlso Not target.RefersTo.StartsWith("=#") AndAlso Not target.RefersTo.EndsWith("!") Then
            Dim LookupRange As String = target.RefersTo.TrimStart("="c).TrimStart
            ' Trimming "=" and leading spaces also catches error references written with a space,
            ' such as "= #REF!", which the StartsWith("=#") test above misses.
            If LookupRange.StartsWith("#") Then
                Return Nothing
            End If
            If LookupRange.StartsWith("""") And LookupRange.EndsWith("""") Then
                LookupRange = LookupRange.Substring(1, LookupRange.Length - 2)
            End If
            Dim w As IWorkbook = Nothing
            If target.RefersTo.Contains("]") Then
                'we need to try to work out the workbook
                Dim Quoted As Boolean = LookupRange.StartsWith("'")
                Dim BracketStart As Integer = LookupRange.IndexOf("[")
                Dim FileName As String = LookupRange.Substring(BracketStart + 1, LookupRange.IndexOf("]") - BracketStart - 1)
                LookupRange = Right(LookupRange, LookupRange.Length - LookupRange.IndexOf("]") - 1)
                If Quoted Then
                    ' The leading quote sat before "[" and was cut away with the file name, so it
                    ' is put back for the sheet-name step.
                    LookupRange = "'" & LookupRange
                End If
                FileName = FileName.Trim("'"c)
                ' The workbook must already be open and its Name must equal the bracketed text
                ' exactly; otherwise w stays Nothing and the function returns Nothing.
                w = (From candidate As IWorkbook In target.Application.Workbooks Where candidate.Name = FileName).FirstOrDefault
            Else
                ' use the active workbook
                w = target.Application.ActiveWorkbook
            End If
            If w IsNot Nothing Then
                ' The sheet name is the text before the last "!", with surrounding single quotes
                ' removed.
                Dim WorksheetName As String = Left(LookupRange, LookupRange.LastIndexOf("!"c))
                ' For "'Sheet 1'!A1", Left gives "'Sheet 1'", and the text between the first and
                ' last quote is "Sheet 1".
                If WorksheetName.StartsWith("'") OrElse WorksheetName.EndsWith("'") Then
                    Dim i As Integer = WorksheetName.IndexOf("'")
                    WorksheetName = WorksheetName.Substring(i + 1, WorksheetName.LastIndexOf("'") - i - 1)
                End If
                Return w.Worksheets(WorksheetName)
            End If
        End If

        Return Nothing

    End Function

End Module
End Namespace
#End Region
