' Copies one row of a 2-D object array into a new zero-based 1-D array, starting from the array's
' own column lower bound.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight

    Public Module ObjectArray_GetRow

        <Extension>
        Public Function GetRow(target As Object(,), rowIndex As Integer) As Object()
            Return Enumerable.Range(target.GetLowerBound(1), target.GetLength(1)) _
                   .Select(Function(colIndex) target(rowIndex, colIndex)).ToArray()
        End Function

    End Module

End Namespace
