Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Module IRange_IsAlignedWith

        ''' <summary>
        ''' Test whether the given range is aligned with this range.
        ''' </summary>
        ''' <param name="range">The given <see cref="IRange"/> to test.</param>
        ''' <param name="plane"><see cref="Plane.Horizontal"/> to test for bottom &amp; top alignment; <see cref="Plane.Vertical"/> to test for left &amp; right alignment.</param>
        <Extension>
        Public Function IsAlignedWith(target As IRange, range As IRange, plane As Plane) As Boolean
            ' The result is False if either range is Nothing. Horizontal needs the same first and
            ' last row, e.g. A1:C5 and F1:F5. Vertical needs the same first and last column.
            Dim alignedWith As Boolean = False
            If target IsNot Nothing And range IsNot Nothing Then
                Select Case plane
                    Case plane.Horizontal
                        alignedWith = target.RowFirst = range.RowFirst AndAlso target.RowLast = range.RowLast
                    Case plane.Vertical
                        alignedWith = target.ColumnFirst = range.ColumnFirst AndAlso target.ColumnLast = range.ColumnLast
                End Select
            End If
            Return alignedWith
        End Function

    End Module

End Namespace
