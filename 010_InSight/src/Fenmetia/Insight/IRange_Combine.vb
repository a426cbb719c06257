Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_Combine
    ''' <summary>
    ''' Combine the entirety of this range with another range 
    ''' considering that the target range may not be contiguous.
    ''' </summary>
    ''' <param name="target">the contiguous or multi-area range to intersect with the given range</param>
    ''' <param name="range">subordinate range being merged with target</param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension()>
    Public Function Combine(target As IRange, range As IRange) As IRange
        ' A null target is not checked and fails at target.Worksheet.
        If range Is Nothing Then
            Throw New ArgumentNullException(NameOf(range))
        End If
        If target.Worksheet.Name <> range.Worksheet.Name Then
            Throw New InvalidOperationException("Unable to combine ranges from different worksheets.")
        End If
        ' Range(a, b) returns the bounding rectangle, so cells in neither range are included: A1
        ' combined with C3 gives A1:C3.
        Return range.Application.Range(target.Contiguous, range.Contiguous)
    End Function
End Module
End Namespace
