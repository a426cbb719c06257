' Reads a range's Formula2 into a zero-based two-dimensional array. If the block read raises a
' COMException, it reads cell by cell instead, and it disposes its working range before returning.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Module IRange_ToArrayFormulas

        ''' <summary>
        ''' Returns a 2-dimensional zero-based array of the range formulas.  
        ''' </summary>
        ''' <returns>The passed in range as an array of formulas</returns>
        <Extension>
        Public Function ToArrayFormulas(range As IRange) As Object(,)
            Return range.ToArrayFormulas(False)
        End Function

        ''' <summary>
        ''' Returns a 2-dimensional zero-based array of the range formulas.  
        ''' </summary>
        ''' <returns>The passed in range as an array of formulas</returns>
        <Extension>
        Public Function ToArrayFormulas(range As IRange, onlyUsedRange As Boolean) As Object(,)
            Dim rng As IRange = Nothing
            If onlyUsedRange Then
                If range Is Nothing Then Throw New ArgumentNullException("range")
                rng = CType(range, IExcelObject).Application.Intersect(range, range.Worksheet.UsedRange)
            Else
                ' Working on a clone means the Dispose at the end releases the copy rather than
                ' the caller's range.
                If range IsNot Nothing Then rng = range.Clone
            End If

            ' Object(0,-1) is one row by zero columns, so callers that loop over GetLength(1) do
            ' nothing. A null range without onlyUsedRange, or an intersection of Nothing, ends
            ' here.
            If rng Is Nothing Then Return New Object(0, -1) {}

            Dim arrayFormulas As Object
            Try
                arrayFormulas = rng.Formula2
            Catch e As COMException
                ' The fallback reads one cell at a time and disposes each one. A cell whose read
                ' fails is skipped, which leaves that row shorter before To2DArray builds the
                ' array.
                Dim listOfLists As ICollection(Of ICollection(Of Object)) = New List(Of ICollection(Of Object))
                For r = 1 To rng.RowCount
                    Dim innerList = New List(Of Object)
                    For c = 1 To rng.ColumnCount
                        Try
                            Dim cell = rng.Item(r, c)
                            Try
                                innerList.Add(cell.Formula2)
                            Finally
                                CType(cell, IDisposable).Dispose()
                            End Try
                        Catch ex As COMException
                        End Try
                    Next
                    listOfLists.Add(innerList)
                Next

                arrayFormulas = ArrayHelpers.To2DArray(listOfLists)
            End Try

            Dim result As Object(,)
            ' A multi-cell read returns an Object(,), which is rebased to zero. A single cell
            ' returns a scalar, which is wrapped as a 1×1 array.
            If TypeOf arrayFormulas Is Object(,) Then
                result = CType(arrayFormulas, Object(,)).ToZeroBasedArray
            Else
                result = New Object(0, 0) {{arrayFormulas}}
            End If

            CType(rng, IDisposable).Dispose()

            Return result
        End Function

    End Module

End Namespace
