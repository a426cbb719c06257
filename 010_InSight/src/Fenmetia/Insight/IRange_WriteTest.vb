' Checks that a worksheet range can be rewritten with its own contents and that Excel reads back
' exactly what was written, throwing an InsightException that names the range otherwise. The
' public WriteTest turns off application events for the whole check. A single cell goes through
' TryWrite and has its formula put back afterwards. Larger ranges are written in one array built
' by GetArrayToInsert, then compared cell by cell. If any cell differs, the range is rewritten row
' by row or column by column to list the parts that fail.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public Module IRange_WriteTest
        <Extension>
        Private Function TryWrite(cell As IRange) As Boolean
            If cell Is Nothing Then
                Throw New ArgumentNullException("range")
            End If
            ' A string value gets a leading apostrophe so Excel keeps it as literal text instead
            ' of converting it.
            Dim value = cell.Value
            Dim toInsert = value
            Dim asString = TryCast(value, String)
            If asString IsNot Nothing Then
                toInsert = "'" & asString
            End If

            Dim toReturn = cell.TrySetValueX(toInsert)

            If toReturn Then
                ' The write counts only if reading the cell back gives the same value it held
                ' before, so any conversion Excel applied shows up as a failure.
                toReturn = (value Is Nothing AndAlso cell.Value Is Nothing) OrElse value.Equals(cell.Value)
            End If

            Return toReturn
        End Function

        Private Function GetArrayToInsert(formulaArray As Object(,), valueArray As Object(,)) As Object(,)
            Dim lower0 = formulaArray.GetLowerBound(0)
            Dim lower1 = formulaArray.GetLowerBound(1)
            ' Builds a zero-based copy whose indexes are offset by the source array's lower
            ' bounds.
            Dim toReturn(formulaArray.GetLength(0) - lower0, formulaArray.GetLength(1) - lower1) As Object
            For i = 0 To toReturn.GetUpperBound(0)
                For k = 0 To toReturn.GetUpperBound(1)

                    Dim value = TryCast(formulaArray(i + lower0, k + lower1), String)
                    ' A cell whose formula text equals its value is a plain text constant, so it
                    ' is prefixed with an apostrophe. Any other string entry is written as its
                    ' formula text, which re-creates the formula.
                    If value IsNot Nothing AndAlso value.Equals(valueArray(i + lower0, k + lower1)) Then
                        toReturn(i, k) = "'" & value
                    Else
                        toReturn(i, k) = value
                    End If
                Next
            Next
            Return toReturn
        End Function

        <Extension>
        Private Sub WriteTest(cell As IRange)
            ' Captured before TryWrite replaces the cell's contents with its value. It is put back
            ' below, before any exception is thrown.
            Dim formulaString = cell.FormulaString
            Dim value = TryWrite(cell)
            If Not String.IsNullOrWhiteSpace(formulaString) AndAlso
               Not formulaString.Equals(cell.FormulaString, StringComparison.OrdinalIgnoreCase) Then
                cell.Formula = formulaString
            End If

            If Not value Then
                Throw New InsightException(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_Values_Into_Range") & " " & cell.Address(True, True).Replace("$", ""))
            End If
        End Sub

        <Extension>
        Public Sub WriteTest(range As IRange, objectType As XDIFObjectType)
            If range Is Nothing Then
                Throw New ArgumentNullException(NameOf(range))
            End If
            ' Events are switched off so the trial writes don't run workbook event handlers. The
            ' Finally block turns them on again only if they were on.
            Dim enableEvents = range.Application.EnableEvents
            If enableEvents Then range.Application.EnableEvents = False
            Try
                If range.Cells.Count = 1 Then
                    WriteTest(range)
                    Return
                End If
                Dim formulasArray = DirectCast(range.Formula, Object(,))
                Dim valueArray = DirectCast(range.Value, Object(,))
                Dim arrayToInsert = GetArrayToInsert(formulasArray, valueArray)


                ' The following slow logic is necessary to make sure that the value set into 
                ' dates, etc. is identical to the one requested. Setting can change this sometimes.
                Dim areEqual = range.TrySetValueX(arrayToInsert)
                ' If the formula read back is no longer the same array type, the write fails
                ' before any element is compared.
                If areEqual Then areEqual = formulasArray.GetType().Equals(DirectCast(range.Formula, Object).GetType())
                ' Flattens both formula arrays and compares them element by element in storage
                ' order.
                If areEqual Then areEqual = formulasArray.Cast(Of Object).SequenceEqual(DirectCast(range.Formula, IEnumerable).Cast(Of Object))
                If areEqual Then
                    Dim writtenValues = DirectCast(range.Value, Object(,))
                    Dim writtenFormulas = DirectCast(range.Formula, Object(,))

                    For i = valueArray.GetLowerBound(0) To valueArray.GetUpperBound(0)
                        For k = valueArray.GetLowerBound(1) To valueArray.GetUpperBound(1)
                            ' Formula cells are checked by their formula. In a text-formatted cell
                            ' the formula text stays as the cell's value, so that value is
                            ' accepted too.
                            If formulasArray(i, k)?.ToString()?.StartsWith("=") Then
                                areEqual = Object.Equals(formulasArray(i, k), writtenFormulas(i, k))
                                If Not areEqual AndAlso range.Cells.Item(i, k).NumberFormat = "@" Then
                                    areEqual = Object.Equals(formulasArray(i, k), writtenValues(i, k))
                                End If
                            Else
                                ' For constants, Nothing and an empty string count as equal, so
                                ' blank cells that come back blank pass.
                                areEqual = Object.Equals(valueArray(i, k), writtenValues(i, k)) OrElse
                                           (String.IsNullOrEmpty(Convert.ToString(valueArray(i, k))) AndAlso
                                            String.IsNullOrEmpty(Convert.ToString(writtenValues(i, k))))
                            End If
                            If Not areEqual Then Exit For
                        Next
                        If Not areEqual Then Exit For
                    Next
                End If

                If Not areEqual Then
                    Dim errorMessage = ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_Values_Into_Range") & " " & range.Address(True, True).Replace("$", "") & ":" & Environment.NewLine
                    ' Row objects are probed row by row, and every other type column by column.
                    ' Each part that refuses its own formula adds a line to one combined message.
                    Select Case objectType
                        Case XDIFObjectType.Row
                            For j = 1 To range.RowLast - range.RowFirst + 1
                                Dim currentRow As IRange = range.Rows(j)
                                If Not currentRow.TrySetValueX(currentRow.Formula) Then
                                    errorMessage &= Environment.NewLine & ResourceHelper.GetString("Messages\ListsAndTables", "Could_Not_Insert_Values_Into_Row") & " " & currentRow.Address(True, True).Replace("$", "")
                                End If
                            Next
                        Case Else
                            For j = 1 To range.ColumnLast - range.ColumnFirst + 1
                                Dim currentColumn = range.Columns(j)
                                If Not currentColumn.TrySetValueX(currentColumn.Formula) Then
                                    errorMessage &= Environment.NewLine & ResourceHelper.GetString("Messages\ListsAndTables", "Could_Not_Insert_Values_Into_Column") & " " & currentColumn.Address(True, True).Replace("$", "")
                                End If
                            Next
                    End Select
                    Throw New InsightException(errorMessage)
                End If
            Finally
                If enableEvents Then range.Application.EnableEvents = True
            End Try
        End Sub

    End Module
End Namespace
