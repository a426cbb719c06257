' Extension methods that write a value or a horizontal alignment to a range and report success as
' a Boolean. Each overload without throwExceptions derives it from sheet protection: on a
' protected sheet a failure returns False quietly, while on an unprotected sheet the exception is
' rethrown. The column-based alignment overload first picks an alignment and then delegates to the
' plain setter.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_TrySetValueX
    <Extension()>
    Public Function TrySetValueX(range As IRange, value As Object) As Boolean
        Return TrySetValueX(range, value, Not range.Worksheet.ProtectContents)
    End Function
    <Extension()>
    Public Function TrySetValueX(range As IRange, value As Object, throwExceptions As Boolean) As Boolean
        Try
            If TypeOf (value) Is String AndAlso value.ToString.StartsWith("=") Then
                ' set as a formula.
                range.Formula = value.ToString
            Else
                ' leverage the type libraries to convert...
                range.Value(XlRangeValueDataType.xlRangeValueDefault) = value
            End If
            Return True
        Catch
            If throwExceptions Then Throw
        End Try
        Return False
    End Function

End Module
Public Module IRange_TrySetHorizontalAlignmentX
    <Extension()>
    Public Function TrySetHorizontalAlignmentX(range As IRange, column As IDBColumn) As Boolean
        Return TrySetHorizontalAlignmentX(range, column, Not range.Worksheet.ProtectContents)
    End Function

    <Extension()>
    Public Function TrySetHorizontalAlignmentX(range As IRange, column As IDBColumn, throwExceptions As Boolean) As Boolean
        Dim defaultAlignment As xlHAlign = xlHAlign.xlHAlignGeneral
        If column.HorizontalAlign <> HorizontalAlign.Default Then
            ' first, use the assigned horizontal alignment.
            defaultAlignment = DataObject.GetXLHorizontalAlignment(column.HorizontalAlign)
        ElseIf Not String.IsNullOrWhiteSpace(column.DataType) Then
            ' next, use the data type alignments.
            Select Case column.DataType
                Case DataType.Boolean.ToString, DataType.Date.ToString
                    defaultAlignment = xlHAlign.xlHAlignRight
            End Select
        End If
        Return TrySetHorizontalAlignmentX(range, defaultAlignment, throwExceptions)
    End Function

    <Extension()>
    Public Function TrySetHorizontalAlignmentX(range As IRange, align As xlHAlign) As Boolean
        Return TrySetHorizontalAlignmentX(range, align, Not range.Worksheet.ProtectContents)
    End Function

    <Extension()>
    Public Function TrySetHorizontalAlignmentX(range As IRange, align As xlHAlign, throwExceptions As Boolean) As Boolean
        Try
            range.HorizontalAlignment = align
            Return True
        Catch
            If throwExceptions Then Throw
        End Try
        Return False
    End Function
End Module
End Namespace
