Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
Public Module IRange_CountNonBlanks

    <Extension>
    Public Function CountNonBlanksX(ByVal range As IRange) As Integer
        ' The address carries no sheet name, so the range's sheet must be active for Evaluate to
        ' count the intended cells.
        Return CInt(ExcelProviders.Application.Evaluate("=COUNTA(" + _
                            range.Address(True, True) + _
                            ")"))
    End Function
End Module
End Namespace
