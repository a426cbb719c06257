' Writes one list-item formula per value into a range in a single block. Each value is escaped,
' quoted when it is text or the range is text-formatted, and wrapped in the RangeHelpers prefix
' and suffix templates with its row and column index. Text cells are switched to General so the
' formulas evaluate, while the remembered "@" still forces quoting.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Imports System.Globalization
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Module IRange_SetListItemFormula

        <Extension>
        Private Function GetFormulaString(target As IRange, value As Object, numberFormat As String, rowIndex As Integer, colIndex As Integer, liPrefix As String, liSuffix As String) As String
            Dim strValue = Convert.ToString(value, CultureInfo.InvariantCulture)
            ' Doubling a quote escapes it inside an Excel string literal, so He said "hi" becomes
            ' He said ""hi"".
            If strValue.Contains(ChrW(34)) Then strValue = strValue.Replace(ChrW(34), ChrW(34) & ChrW(34))
            Dim strResult As String
            If (numberFormat = "@"c) OrElse (TypeOf value Is String OrElse TypeOf value Is Date OrElse TypeOf value Is DBNull) Then
                ' Text longer than 255 characters exceeds Excel's limit for a string literal in a
                ' formula, so FormatStringManager builds it instead.
                If strValue.Length > 255 Then
                    strResult = FormatStringManager.ResolveLongString(strValue)
                Else
                    strResult = ChrW(34) & strValue & ChrW(34)
                End If
            Else
                strResult = strValue
            End If

            ' The prefix and suffix are format templates in which {0} receives the row index and
            ' {1} the column index.
            Return String.Format(liPrefix, rowIndex, colIndex) & strResult & String.Format(liSuffix, rowIndex, colIndex)
        End Function

        <Extension>
        Public Function TrySetListItemFormula(target As IRange, value As Object, rowIndex As Integer, colIndex As Integer) As Boolean
            Return SetListItemFormulaFrom(target, {value}, rowIndex, colIndex)
        End Function

        <Extension>
        Public Function TrySetListItemFormula(target As IRange, values As IEnumerable(Of Object), colIndex As Integer) As Boolean
            Return SetListItemFormulaFrom(target, values, 0, colIndex)
        End Function

        Private Function SetListItemFormulaFrom(target As IRange, values As IEnumerable(Of Object), firstRow As Integer, colIndex As Integer) As Boolean
            Dim valueList As New List(Of String)

            ' The following code is needed for ranges with multiple number formats
            Dim numberFormat = target.NumberFormat
            ' A Nothing NumberFormat means the range has mixed formats, so each cell is checked. A
            ' single text cell is enough for all values to be quoted.
            If numberFormat = "@"c Then
                target.TrySetNumberFormatX("General")
            ElseIf numberFormat Is Nothing Then
                For Each singleCell In target.Cells
                    If singleCell.NumberFormat = "@"c Then
                        numberFormat = "@"
                        singleCell.TrySetNumberFormatX("General")
                    End If
                Next
            End If

            ' Rows are numbered from firstRow: the sequence overload starts at 0 and the
            ' single-value overload at its rowIndex.
            For r = 0 To values.Count - 1
                valueList.Add(target.GetFormulaString(values(r), numberFormat, firstRow + r, colIndex, RangeHelpers.GetListItemPrefix(), RangeHelpers.GetListItemSuffix()))
            Next

            SetListItemFormulaFrom = True
            Try
                target.Formula = CType(valueList.To2DArray(0), Object(,))
            Catch
                Return False
            End Try
        End Function

    End Module

End Namespace
