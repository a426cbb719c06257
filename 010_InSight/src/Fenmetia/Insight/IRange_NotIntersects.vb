' Extension that returns the cells of one range that lie outside another, or Nothing when none
' remain. Multi-area inputs are split and handled by calling the method again on each area, so the
' core work only ever handles one rectangle against another. For that case the overlap is found
' with Intersect, and up to four rectangular bands around it are merged with Union, the
' Application object taken from the range itself.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public Module IRange_NotIntersects
        ''' <summary>
        ''' Gets the portion of an <see cref="IRange"/> that does not intersect with another.
        ''' </summary>
        ''' <param name="target">The target.</param>
        ''' <param name="subtractRange">The subtract range.</param>
        ''' <returns>An <see cref="IRange"/> containing the area of the <paramref name="target"/> that does not intersect with the <paramref name="subtractRange"/>.</returns>
        <Extension>
        Function Subtract(target As IRange, subtractRange As IRange) As IRange
            If target Is Nothing Then
                Throw New ArgumentNullException(NameOf(target))
            End If
            If subtractRange Is Nothing Then
                Throw New ArgumentNullException(NameOf(subtractRange))
            End If
            Dim toReturn As IRange = Nothing
            ' A multi-area target is handled one area at a time, and the partial results are
            ' unioned together.
            If target.Areas.Count > 1 Then
                For Each currentArea In target.Areas
                    If toReturn Is Nothing Then
                        toReturn = currentArea.Subtract(subtractRange)
                    Else
                        toReturn = CType(toReturn, Interfaces.Excel.IExcelObject).Application.Union(toReturn, currentArea.Subtract(subtractRange))
                    End If
                Next
            Else
                ' Removes each area of the subtrahend in turn from what is left of the target.
                If subtractRange.Areas.Count > 1 Then
                    toReturn = target
                    For Each currentArea In subtractRange.Areas
                        ' Once nothing is left, stop, since calling Subtract on Nothing would
                        ' throw at the null check above.
                        If toReturn Is Nothing Then Exit For
                        toReturn = toReturn.Subtract(currentArea)
                    Next
                Else

                    ' Both ranges are single rectangles here, so the remainder is at most four
                    ' bands around their overlap.
                    Dim intersect As IRange = CType(target, Interfaces.Excel.IExcelObject).Application.Intersect(target, subtractRange)
                    Dim rangesToUnion As New List(Of IRange)()

                    If intersect Is Nothing Then
                        rangesToUnion.Add(target)
                    Else

                        Dim intersectInfo As New RangeInfo(intersect)
                        Dim subtractedInfo As New RangeInfo(target)

                        ' Top and bottom bands span the target's full width, while left and right
                        ' bands span its full height, so corners overlap and Union merges them.
                        ' Example: target rows 1-10, columns 1-5, overlap rows 4-6, columns 2-3
                        ' gives rows 1-3, rows 7-10, column 1 and columns 4-5.
                        If intersectInfo.RowFirst > subtractedInfo.RowFirst Then rangesToUnion.Add(target.Worksheet.Range(subtractedInfo.RowFirst, intersectInfo.RowFirst - 1, subtractedInfo.ColumnFirst, subtractedInfo.ColumnLast))
                        If intersectInfo.RowLast < subtractedInfo.RowLast Then rangesToUnion.Add(target.Worksheet.Range(intersectInfo.RowLast + 1, subtractedInfo.RowLast, subtractedInfo.ColumnFirst, subtractedInfo.ColumnLast))
                        If intersectInfo.ColumnFirst > subtractedInfo.ColumnFirst Then rangesToUnion.Add(target.Worksheet.Range(subtractedInfo.RowFirst, subtractedInfo.RowLast, subtractedInfo.ColumnFirst, intersectInfo.ColumnFirst - 1))
                        If intersectInfo.ColumnLast < subtractedInfo.ColumnLast Then rangesToUnion.Add(target.Worksheet.Range(subtractedInfo.RowFirst, subtractedInfo.RowLast, intersectInfo.ColumnLast + 1, subtractedInfo.ColumnLast))
                    End If

                    ' No bands means the target lies wholly inside the subtrahend, so the result
                    ' stays Nothing.
                    If rangesToUnion.Any Then
                        For Each currentRange In rangesToUnion
                            If toReturn Is Nothing Then
                                toReturn = currentRange
                            Else
                                toReturn = CType(toReturn, Interfaces.Excel.IExcelObject).Application.Union(toReturn, currentRange)
                            End If
                        Next
                    End If

                End If
            End If
            Return toReturn
        End Function


    End Module
End Namespace
