Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
Public Module IRange_CountNonBlanks

    <Extension>
    Public Function CountNonBlanksX(ByVal range As IRange) As Integer
        ' The address carries no sheet name, so it is evaluated on the range's own sheet.
        Return CInt(range.Worksheet.Evaluate("=COUNTA(" + _
                            range.Address(True, True) + _
                            ")"))
    End Function
End Module
End Namespace
