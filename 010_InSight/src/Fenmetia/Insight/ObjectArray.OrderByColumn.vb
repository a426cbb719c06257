' Returns a copy of a 2-D object array with its rows reordered by one column, keeping the original
' bounds.
Option Explicit On
Option Infer On
Option Strict On

Namespace Fenmetia.Insight

    Public Module ObjectArray_OrderByColumn

        <System.Runtime.CompilerServices.Extension>
        Public Function OrderByColumn(target As Object(,), colIndex As Integer) As Object(,)
            Dim result As Object(,) = CType(Array.CreateInstance(GetType(Object), {target.GetLength(0), target.GetLength(1)}, {target.GetLowerBound(0), target.GetLowerBound(1)}), Object(,))

            Dim rows As New List(Of Object())
            For r = target.GetLowerBound(0) To target.GetUpperBound(0)
                rows.Add(target.GetRow(r))
            Next

            ' colIndex indexes the zero-based row copies, whatever the array's lower bound.
            ' Nothing sorts last, other non-strings before strings, then by value, and OrderBy is
            ' stable so ties keep their order.
            Dim sortedRows As Object()() = rows.OrderBy(Function(item) item(colIndex) Is Nothing).ThenBy(Function(item) TypeOf item(colIndex) Is String).ThenBy(Function(item) item(colIndex)).ToArray

            For r = target.GetLowerBound(0) To target.GetUpperBound(0)
                For c = target.GetLowerBound(1) To target.GetUpperBound(1)
                    result(r, c) = sortedRows(r - target.GetLowerBound(0))(c - target.GetLowerBound(1))
                Next
            Next

            Return result
        End Function

    End Module

End Namespace
