Namespace Fenmetia.Insight
    ''' <summary>
    ''' Operations on arrays
    ''' </summary>
    Public Class ArrayHelpers

        ''' <summary>
        ''' Converts the source array into a 1 dimensional array
        ''' </summary>
        ''' <param name="sourceArray">The array to convert</param>
        ''' <returns>The 1 dimensional array</returns>
        Public Shared Function To1DArray(sourceArray As ICollection) As Object()
            ' Only Object() and Object(,) pass. String() passes through array covariance, but
            ' value-type arrays such as Integer() throw.
            If Not (TypeOf sourceArray Is Object() Or TypeOf sourceArray Is Object(,)) Then Throw New NotSupportedException("Only arrays of up to 2 dimensions are supported.")

            Dim arr() As Object = Nothing
            ' A 2D array is flattened in row-major order: {{1,2},{3,4}} becomes {1,2,3,4}.
            If TypeOf sourceArray Is IEnumerable Then
                arr = CType(sourceArray, IEnumerable).Cast(Of Object).ToArray
            Else
                arr = {sourceArray}
            End If

            Return arr
        End Function

        ''' <summary>
        ''' Converts the source array into a 2 dimensional array
        ''' </summary>
        ''' <param name="sourceArray">The array to convert</param>
        ''' <returns>The 2 dimensional array</returns>
        Public Shared Function To2DArray(sourceArray As ICollection) As Object(,)
            If Not (TypeOf sourceArray Is Object() Or TypeOf sourceArray Is Object(,)) Then Throw New NotSupportedException("Only arrays of up to 2 dimensions are supported.")

            Dim arr(,) As Object = Nothing
            If TypeOf sourceArray Is System.Array = False Then
                arr = {{sourceArray, Nothing}}
            ElseIf TypeOf sourceArray Is Object(,) = False Then
                ' A 1D array becomes a single column: {a,b,c} becomes a 3x1 array.
                ReDim arr(CType(sourceArray, Object()).Length - 1, 0)
                For i As Integer = 0 To CType(sourceArray, Object()).Length - 1
                    arr(i, 0) = CType(sourceArray, Object())(i)
                Next
            Else
                ' A 2D array is returned as the same instance, not a copy.
                arr = CType(sourceArray, Object(,))
            End If


            Return arr
        End Function

        ''' <summary>
        ''' Ragged rows are padded with the default of T. Rows of 2 and 3 items give a 2x3 result
        ''' whose last cell in row 0 is the default. An empty source throws from Max.
        ''' </summary>
        Public Shared Function To2DArray(Of T)(source As ICollection(Of ICollection(Of T))) As T(,)
            Dim maxCount As Integer = source.Max(Function(c) c.Count)
            Dim result(source.Count() - 1, maxCount - 1) As T
            Dim r As Integer = 0
            For Each row In source
                Dim c As Integer = 0
                For Each cell In row
                    result(r, c) = cell
                    c += 1
                Next
                r += 1
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns a 1 dimensional array from a specific dimension of the source 2 dimensional array
        ''' </summary>
        ''' <param name="sourceArray">The array to convert</param>
        ''' <param name="dimension">The dimension to take the array from</param>
        Public Shared Function GetDimensionFrom2DArray(sourceArray As ICollection, dimension As Integer) As Object()
            ' Dimension 0 returns the first column and 1 returns the first row. Any other value
            ' throws from GetLength.
            If TypeOf sourceArray Is Object(,) = False Then Throw New NotSupportedException("Only 2D arrays are supported.")
            Dim arr(,) = CType(sourceArray, Object(,))
            Dim newArray = New ArrayList
            For i = 0 To arr.GetLength(dimension) - 1
                If dimension = 0 Then
                    newArray.Add(arr(i, 0))
                Else
                    newArray.Add(arr(0, i))
                End If
            Next
            Return newArray.ToArray
        End Function
    End Class
End Namespace
