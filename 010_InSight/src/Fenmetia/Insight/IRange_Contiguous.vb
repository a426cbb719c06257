Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_Contiguous
    ''' <summary>
    ''' Combine the entirety of this range with another range to give a contiguous area accounting for multiple areas.
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns>Range range which contains every cell referred to by the areas of this range</returns>
    <Runtime.CompilerServices.Extension()> _
    Public Function Contiguous(range As IRange) As IRange
        Dim app = range.Application
        ' Each area is folded into a bounding rectangle. Areas A1:A2 and C5 give A1:C5, which also
        ' covers B1:C4.
        Dim contiguousRange As IRange = range 'work from first parameter thru each additional range
        For Each rng In range.Areas
            contiguousRange = app.Range(contiguousRange, rng)
        Next

        Return contiguousRange

    End Function
End Module
End Namespace
