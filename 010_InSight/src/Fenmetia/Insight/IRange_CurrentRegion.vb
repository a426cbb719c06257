Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public Module IRange_CurrentRegion

        <System.Runtime.CompilerServices.Extension()>
        Public Function CurrentRegionX(ByVal target As IRange,
                                       ByVal objectType As XDIFObjectType,
                                       ByVal aboveLeftGapCount As Integer,
                                       ByVal belowRightGapCount As Integer,
                                       ByVal hasHeaders As Boolean) As IRange
            ' All four directions with useDestinationRange set, so a target inside a destination
            ' range starts from that whole range.
            Dim directions() As xlDirection = {xlDirection.xlDown, xlDirection.xlToLeft, xlDirection.xlToRight, xlDirection.xlUp}
            Return target.CurrentRegionX(objectType, aboveLeftGapCount, belowRightGapCount, hasHeaders, directions, True)
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function CurrentRegionX(ByVal target As IRange,
                                       ByVal objectType As XDIFObjectType,
                                       ByVal aboveLeftGapCount As Integer,
                                       ByVal belowRightGapCount As Integer,
                                       ByVal hasHeaders As Boolean,
                                       ByVal directions As ICollection(Of xlDirection)) As IRange

            Dim worksheet As IWorksheet = target.Worksheet
            Dim app As IApplication = worksheet.Application
            Dim cr As IRange = target

            ' Built once against the starting target and not rebuilt as cr grows.
            Dim avoidRanges As New List(Of RangeInfo)

            For Each item In NameManager.GetDestinationNames(worksheet)
                ' Names whose range or non-blank cells are Nothing add no avoid range.
                Dim r = item.RefersToRange?.GetNonBlankCells
                If r Is Nothing Then
                    Continue For
                End If

                For Each rng In r.Areas
                    ' With headers, an area lying only on the target's first row is kept. Any
                    ' other area avoids the whole named range, not just that area.
                    If objectType = XDIFObjectType.Variable And hasHeaders Then
                        If rng.RowFirst <> target.RowFirst OrElse rng.RowLast <> target.RowFirst Then
                            avoidRanges.Add(New RangeInfo(item.RefersToRange))
                        End If
                    Else
                        ' For Command and Table an area is left out only when IsAvoidRange says
                        ' so; every other type avoids every area.
                        Dim isAvoid As Boolean = True
                        Select Case objectType
                            Case XDIFObjectType.Command
                                If Not IsAvoidRange(cr, rng, objectType, hasHeaders) Then
                                    isAvoid = False
                                End If
                            Case XDIFObjectType.Table
                                If Not IsAvoidRange(cr, rng, objectType, hasHeaders) Then
                                    isAvoid = False
                                End If
                        End Select
                        If isAvoid Then
                            avoidRanges.Add(New RangeInfo(rng))
                        End If
                    End If
                Next

            Next

            ' List objects go through IsAvoidRange for every object type.
            For Each item In worksheet.ListObjects
                Dim rng = item.Range
                If (IsAvoidRange(cr, rng, objectType, hasHeaders)) Then
                    avoidRanges.Add(New RangeInfo(rng))
                End If
            Next

            ' Expand LEFT
            If directions.Contains(xlDirection.xlToLeft) Then
                ' Each piece grows on its own, so rows beside an avoid range stop early. The first
                ' piece is spanned with its region and the rest are unioned onto it.
                Dim ranges = SplitRange(cr, avoidRanges, aboveLeftGapCount, 0)
                cr = worksheet.Range(ranges(0), GetRegion(ranges(0), aboveLeftGapCount, xlDirection.xlToLeft, avoidRanges, objectType))
                If ranges.Count > 1 Then
                    For index = 1 To ranges.Count - 1
                        cr = app.Union(cr, worksheet.Range(ranges(index), GetRegion(ranges(index), aboveLeftGapCount, xlDirection.xlToLeft, avoidRanges, objectType)))
                    Next
                End If
            End If

            ' Expand RIGHT
            If directions.Contains(xlDirection.xlToRight) Then
                Dim ranges = SplitRange(cr, avoidRanges, 0, belowRightGapCount)
                cr = worksheet.Range(ranges(0), GetRegion(ranges(0), belowRightGapCount, xlDirection.xlToRight, avoidRanges, objectType))
                If ranges.Count > 1 Then
                    For index = 1 To ranges.Count - 1
                        cr = app.Union(cr, worksheet.Range(ranges(index), GetRegion(ranges(index), belowRightGapCount, xlDirection.xlToRight, avoidRanges, objectType)))
                    Next
                End If
            End If

            ' Expand UP
            If (directions.Contains(xlDirection.xlUp)) Then
                ' With no avoid ranges this only separates existing areas and orders them top
                ' first.
                Dim ranges = SplitRange(cr)
                cr = worksheet.Range(ranges(0), GetRegion(ranges(0), aboveLeftGapCount, xlDirection.xlUp, avoidRanges, objectType))
                If (ranges.Count > 1) Then
                    For index = 1 To ranges.Count - 1
                        cr = app.Union(cr, worksheet.Range(ranges(index), GetRegion(ranges(index), aboveLeftGapCount, xlDirection.xlUp, avoidRanges, objectType)))
                    Next
                End If
            End If

            ' Expand DOWN
            If (directions.Contains(xlDirection.xlDown)) Then
                Dim ranges = SplitRange(cr)
                cr = worksheet.Range(ranges(0), GetRegion(ranges(0), belowRightGapCount, xlDirection.xlDown, avoidRanges, objectType))
                If (ranges.Count > 1) Then
                    For index = 1 To ranges.Count - 1
                        cr = app.Union(cr, worksheet.Range(ranges(index), GetRegion(ranges(index), belowRightGapCount, xlDirection.xlDown, avoidRanges, objectType)))
                    Next
                End If
            End If

            ' Rows added vertically may reach further sideways, so a single-area result is widened
            ' left and right again, whether or not directions includes those.
            If (directions.Contains(xlDirection.xlUp) OrElse directions.Contains(xlDirection.xlDown)) Then
                ' expand a single area left and right again
                If (cr.Areas.Count <= 1) Then
                    cr = worksheet.Range(cr, GetRegion(cr, aboveLeftGapCount, xlDirection.xlToLeft, avoidRanges, objectType))
                    cr = worksheet.Range(cr, GetRegion(cr, belowRightGapCount, xlDirection.xlToRight, avoidRanges, objectType))
                End If
            End If

            ' Command results keep only the target's columns, Table and Variable results only its
            ' rows. Other types are returned untrimmed.
            Select Case objectType
                Case XDIFObjectType.Command
                    cr = app.Intersect(cr, target.EntireColumn)
                Case XDIFObjectType.Table, XDIFObjectType.Variable
                    cr = app.Intersect(cr, target.EntireRow)
            End Select

            Return cr
        End Function

        <Global.System.Runtime.CompilerServices.Extension()>
        Public Function CurrentRegionX(ByVal target As IRange _
                                     , ByVal objectType As Insight.Configuration.XDIFObjectType _
                                     , ByVal aboveLeftGapCount As Integer _
                                     , ByVal belowRightGapCount As Integer _
                                     , ByVal hasHeaders As Boolean _
                                     , ByVal directions As ICollection(Of xlDirection) _
                                     , ByVal useDestinationRange As Boolean) As IRange

            Dim result As IRange = Nothing

            ' Outside any destination range the built-in CurrentRegion is returned, and
            ' objectType, gaps and directions are ignored.
            If (DestinationRangeHelpers.IsInDestinationRange(target)) Then
                If (useDestinationRange) Then
                    ' With useDestinationRange the whole destination range, not the selection, is
                    ' the starting block. A missing destination name raises InsightException.
                    Dim manager As New NameManager(target)
                    If (manager.GetDestinationName Is Nothing) Then
                        Throw New Insight.Configuration.InsightException("Cannot find destinationRange for target cells '" & target.Address(True, True) & "'.")
                    End If
                    result = GetCurrentRegion(manager, objectType, aboveLeftGapCount, belowRightGapCount, hasHeaders, directions)
                Else
                    result = CurrentRegionX(target, objectType, aboveLeftGapCount, belowRightGapCount, hasHeaders, directions)
                End If
            Else
                result = target.CurrentRegion
            End If

            Return result
        End Function

#Region " Private Stuff "

        Private Function SplitRange(ByVal target As IRange) As IEnumerable(Of IRange)
            Return SplitRange(target, Enumerable.Empty(Of RangeInfo), 0, 0)
        End Function

        Private Function SplitRange(ByVal target As IRange, ByVal avoidRanges As IEnumerable(Of RangeInfo), ByVal leftgap As Integer, ByVal rightgap As Integer) As IEnumerable(Of IRange)

            Dim result As New List(Of IRange)
            For Each rng In target.Areas
                Dim splits As New List(Of IRange)
                If avoidRanges.Any Then
                    Dim i As Integer
                    ' When no avoid range matches, the loop ends with i equal to
                    ' avoidRanges.Count, so the check below recurses only after a split at an
                    ' index before the last one.
                    For i = 0 To avoidRanges.Count - 1
                        ' The avoid range must lie strictly inside the area's rows and overlap its
                        ' columns widened by gap + 1 on each side. For example, columns 3 to 5
                        ' with rightgap 2 reach column 8. The area is then cut into three pieces:
                        ' rows above, the avoid rows, and rows below.
                        Dim avoidRange As RangeInfo = avoidRanges(i)
                        'Only check later items va Skip method

                        If avoidRange.RowFirst > rng.RowFirst AndAlso avoidRange.RowLast < rng.RowLast Then
                            'check if the avoid is within range
                            If (avoidRange.ColumnFirst <= rng.ColumnLast + If(rightgap > 0, rightgap + 1, 0) AndAlso avoidRange.ColumnLast >= rng.ColumnFirst + If(leftgap > 0, -leftgap - 1, 0)) Then
                                With rng.Worksheet
                                    splits.Add(.Range(rng.RowFirst, avoidRange.RowFirst - 1, rng.ColumnFirst, rng.ColumnLast))
                                    splits.Add(.Range(avoidRange.RowFirst, avoidRange.RowLast, rng.ColumnFirst, rng.ColumnLast))
                                    splits.Add(.Range((avoidRange.RowLast + 1), rng.RowLast, rng.ColumnFirst, rng.ColumnLast))
                                End With
                                Exit For
                            End If
                        End If
                    Next
                    'handle skips if ranges are split
                    If i < (avoidRanges.Count - 1) Then
                        ' Walking backwards lets each split be replaced in place: its results are
                        ' appended at the end and the original removed, leaving lower indexes
                        ' untouched. Only avoid ranges after i are passed on.
                        For index = (splits.Count - 1) To 0 Step -1
                            splits.AddRange(SplitRange(splits(index), avoidRanges.Skip(i + 1), leftgap, rightgap))
                            splits.RemoveAt(index)
                        Next
                    End If
                End If

                If splits.Any Then
                    result.AddRange(splits)
                Else
                    result.Add(rng)
                End If
            Next

            ' Ordered by row so ranges(0) is the topmost piece, the one callers span first.
            Return result.OrderBy(Function(r) r.Row)

        End Function

        Private Function GetCurrentRegion(ByVal manager As NameManager _
                                        , ByVal objectType As XDIFObjectType _
                                        , ByVal aboveLeftGapCount As Integer _
                                        , ByVal belowRightGapCount As Integer _
                                        , ByVal hasHeaders As Boolean _
                                        , ByVal directions As ICollection(Of xlDirection)) As IRange
            Return CurrentRegionX(manager.GetDestinationName.RefersToRange, objectType, aboveLeftGapCount, belowRightGapCount, hasHeaders, directions)
        End Function

        Private Function IsAvoidRange(ByVal target As IRange _
                                    , ByVal item As IRange _
                                    , ByVal objectType As Insight.Configuration.XDIFObjectType _
                                    , ByVal hasHeaders As Boolean) As Boolean

            Dim result As Boolean = True
            Dim app As IApplication = ExcelProviders.Application

            ' A single-cell target avoids every item for any object type. Only larger targets
            ' reach the type check, which throws for types other than Command and Table.
            If (target.Cells.Count > 1) Then
                With app.Range(target.Cells(If(hasHeaders, 2, 1), -1), target.Cells(target.Cells.Count, -1))
                    ' we need to check for the intersect between the current target and the item
                    ' however, we need to take headers into consideration
                    ' so check if the item is or within as needed

                    Select Case objectType
                        Case XDIFObjectType.Command

                            If (app.Intersect(.EntireColumn, item) Is Nothing) Then
                                result = False
                            End If

                        Case XDIFObjectType.Table

                            If (app.Intersect(.EntireRow, item) Is Nothing) Then
                                result = False
                            End If

                        Case Else

                            Throw New NotImplementedException("Object Type Not Supported!")

                    End Select
                End With

            End If

            Return result

        End Function

        Private Function GetRegion(ByVal target As IRange _
                                 , ByVal gapCount As Integer _
                                 , ByVal direction As xlDirection _
                                 , ByVal avoid As IEnumerable(Of RangeInfo) _
                                 , ByVal objectType As XDIFObjectType) As IRange

            ' Start with the original target
            ' Then, keep extending until we have the true "cr" of this area
            Dim result As IRange = target.Clone
            Dim columnOffset As Integer = 0
            Dim rowOffset As Integer = 0

            ' The first Offset argument is the row step. xlDown sets columnOffset to 1, so
            ' columnOffset moves rows and rowOffset moves columns.
            Select Case direction
                Case xlDirection.xlToRight
                    columnOffset = 0
                    rowOffset = 1
                Case xlDirection.xlDown
                    columnOffset = 1
                    rowOffset = 0
                Case xlDirection.xlToLeft
                    columnOffset = 0
                    rowOffset = -1
                Case xlDirection.xlUp
                    columnOffset = -1
                    rowOffset = 0
                Case Else
                    Throw New ArgumentException("Direction not supported", "direction")
            End Select

            ' Worksheet working store
            ' MUST BE A CLONE!
            Dim ws = target.Worksheet.Clone

            ' The test range is the edge we need to examine
            Dim testRange As IRange = target

            ' Taken once per GetRegion call, and every edge test compares against this snapshot.
            Dim usedRange = New RangeInfo(ws.UsedRange)
            Dim counter As Integer = 0

            ' The growing result, not target, is tested, so each check looks past the current
            ' edge. The loop ends only when IsEdgeOfRegion returns True.
            While Not IsEdgeOfRegion(result, gapCount, direction, avoid, objectType, usedRange)

                counter += 1

                ' OK, we need to extend the test range one row in the given direction
                Select Case direction

                    Case xlDirection.xlDown
                        ' Each step moves the original edge line counter lines out and spans it
                        ' with result. For example, with target rows 5 to 7 going down and counter
                        ' 2, row 7 offset by 2 is row 9, so result covers rows 5 to 9.
                        testRange = target.Rows(target.RowCount).Offset((columnOffset * counter), (rowOffset * counter))
                    Case xlDirection.xlUp
                        testRange = target.Rows(1).Offset((columnOffset * counter), (rowOffset * counter))
                    Case xlDirection.xlToRight
                        testRange = target.Columns(target.ColumnCount).Offset((columnOffset * counter), (rowOffset * counter))
                    Case xlDirection.xlToLeft
                        testRange = target.Columns(1).Offset((columnOffset * counter), (rowOffset * counter))

                End Select

                ' OK, it's not here yet, so do a union
                result = ws.Range(result, testRange)

            End While

            Return result

        End Function

        Private Function IsEdgeOfRegion(ByVal target As IRange _
                                      , ByVal gapCount As Integer _
                                      , ByVal direction As xlDirection _
                                      , ByVal avoid As IEnumerable(Of RangeInfo) _
                                      , ByVal objectType As XDIFObjectType _
                                      , ByVal usedRange As RangeInfo) As Boolean

            Dim result As Boolean = True
            Dim columnOffset As Integer = 0
            Dim rowOffset As Integer = 0
            Dim destinationRangeCheck = True

            Select Case direction
                Case xlDirection.xlToRight
                    columnOffset = 0
                    rowOffset = 1
                    ' For commands going right and tables going down, the used-range test applies
                    ' everywhere, so empty lines inside the used range still extend the region.
                    If objectType = XDIFObjectType.Command Then
                        destinationRangeCheck = False
                    End If
                Case xlDirection.xlDown
                    columnOffset = 1
                    rowOffset = 0
                    If objectType = XDIFObjectType.Table Then
                        destinationRangeCheck = False
                    End If
                Case xlDirection.xlToLeft
                    columnOffset = 0
                    rowOffset = -1
                Case xlDirection.xlUp
                    columnOffset = -1
                    rowOffset = 0
                Case Else
                    Throw New ArgumentException("Direction not supported", "direction")
            End Select

            Dim testRange As IRange = target

            ' Scans gapCount + 1 lines past the edge, so up to gapCount empty lines are bridged.
            ' For example, gapCount 2 looks at three lines and the region grows if any of them has
            ' content.
            For index = 0 To gapCount

                Try

                    Select Case direction

                        Case xlDirection.xlDown
                            testRange = testRange.Rows(testRange.RowCount).Offset(columnOffset, rowOffset)
                        Case xlDirection.xlUp
                            ' Up and left stop at row or column 1 instead of offsetting off the
                            ' sheet, and result keeps its value so far.
                            If testRange.RowFirst <= 1 Then Exit For
                            testRange = testRange.Rows(1).Offset(columnOffset, rowOffset)
                        Case xlDirection.xlToRight
                            testRange = testRange.Columns(testRange.ColumnCount).Offset(columnOffset, rowOffset)
                        Case xlDirection.xlToLeft
                            If testRange.ColumnFirst <= 1 Then Exit For
                            testRange = testRange.Columns(1).Offset(columnOffset, rowOffset)

                    End Select

                    ' Touching an avoid range ends the scan. A used-range hit before it does not
                    ' exit the loop, so result may already be False here.
                    If (IntersectsAvoidRange(testRange, avoid)) Then Exit For

                    ' Outside the destination range a non-empty cell continues the region,
                    ' otherwise any cell within the used range does.

                    If (destinationRangeCheck AndAlso Not DestinationRangeHelpers.IsInDestinationRange(testRange)) Then

                        If Not RangeHelpers.IsEmptyRange(testRange) Then
                            result = False
                            Exit For
                        End If

                    Else

                        If (testRange.ColumnFirst <= usedRange.ColumnLast AndAlso testRange.ColumnLast >= usedRange.ColumnFirst AndAlso testRange.RowFirst <= usedRange.RowLast AndAlso testRange.RowLast >= usedRange.RowFirst) Then
                            result = False
                        End If

                    End If

                Catch ex As System.Runtime.InteropServices.COMException
                    ' Any COMException, such as stepping past the last row or column, ends the
                    ' scan with the result so far.
                    Exit For
                End Try

            Next

            Return result

        End Function

        Private Function IntersectsAvoidRange(ByVal target As IRange, ByVal avoid As IEnumerable(Of RangeInfo)) As Boolean

            Dim result As Boolean = False

            ' Loop through the avoid ranges and if any of them intersects with the target
            ' then we cannot consider this condition met.  Do not modify the return parameter
            ' early so we can exit the loop.

            For Each item In avoid
                If (item.Intersects(target)) Then
                    result = True
                    Exit For
                End If
            Next item

            Return result

        End Function

#End Region

    End Module
End Namespace
