Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Module ICollection_To2DArray
    ''' <summary>
    ''' Returns the contents of a collection as a 2D array object or Nothing if the dimension is out of range.
    ''' </summary>
    ''' <param name="target">The colleciton to convert to an array.</param>
    ''' <param name="dimension">The dimension to add the collection into. Zero for horizontal, 1 for vertical.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function To2DArray(target As ICollection, Optional dimension As Integer = 0) As Object(,)
        ' Only 0 or 1 are accepted; anything else throws rather than returning Nothing.
        If Not dimension.In({0, 1}) Then
            Throw New System.ArgumentOutOfRangeException("dimension")
        End If
        Dim ret(,) As Object = Nothing
        Dim ctr As Integer = 0
        Select Case dimension
            Case 0
                ' Dimension 0 gives one row per item, e.g. 3 items give ret(2, 0). The upper bound
                ' is clamped at 0, so an empty collection still yields a 1x1 array holding
                ' Nothing.
                ReDim ret(Math.Max(target.Count - 1, 0), 0)
                For Each value In target
                    ret(ctr, 0) = value
                    ctr += 1
                Next
            Case 1
                ' Dimension 1 gives a single row, e.g. 3 items give ret(0, 2). ReDim Preserve on a
                ' Nothing array just allocates it.
                ReDim Preserve ret(0, Math.Max(target.Count - 1, 0))
                For Each value In target
                    ret(0, ctr) = value
                    ctr += 1
                Next
        End Select
        Return ret
    End Function
End Module
End Namespace
