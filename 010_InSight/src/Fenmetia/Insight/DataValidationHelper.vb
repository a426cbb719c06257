' Reads the validation Formula1 source of a range, returning Nothing instead of passing on any
' exception raised while reading it.
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
    Public Class DataValidationHelper
        Public Shared Function GetValidationSource(ByVal range As IRange) As Object
            Try
                Return range.Validation.Formula1
            Catch
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
