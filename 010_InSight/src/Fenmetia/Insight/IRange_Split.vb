Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
Public Module IRange_Split
    ''' <summary>
    ''' Returns the range as if it was split into areas.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The whole reason for this method is to expand a non-contiguous area from the same worksheet.
    ''' none-Excel ranges are considered to be in a worksheet, but not in Excel, so no Excel range.
    ''' </remarks>
    <Extension()>
    Public Function Split(target As IRange) As IEnumerable(Of IRange)

        ' The two-level query flattens each item of target into its members. ToList enumerates
        ' once, here, rather than each time the caller iterates.
        Return (From item As IRange In target, i As IRange In item
                Select i).ToList

    End Function
End Module
End Namespace
