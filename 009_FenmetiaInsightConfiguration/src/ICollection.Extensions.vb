' Copies a collection's items, in enumeration order, into a single-column or single-row
' two-dimensional Object array.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module ICollection_To2DArray

    <Extension()>
    Public Function [To2DArray](target As System.Collections.ICollection, Optional dimension As Integer = 0) As Object(,)

        If Not dimension.In(0, 1) Then Throw New ArgumentOutOfRangeException("dimension")

        Dim j As Integer = 0
        Dim array(,) As Object = Nothing

        Select Case dimension
            Case 0
                ' Count 3 gives bounds (2,0): three rows, one column; an empty collection still
                ' gets one slot, left Nothing.
                ReDim array(Math.Max(target.Count - 1, 0), 0)
                For Each obj In target
                    array(j, 0) = obj
                    j += 1
                Next

            Case 1
                ' Same sizing as above but along the second dimension, e.g. count 3 gives bounds
                ' (0,2).
                ReDim Preserve array(0, Math.Max(target.Count - 1, 0))
                For Each obj In target
                    array(0, j) = obj
                    j += 1
                Next

        End Select

        Return array

    End Function

End Module
End Namespace
