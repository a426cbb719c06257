' Sets a range's number format and reports whether it succeeded.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
Public Module IRange_TrySetNumberFormatX

    <Extension>
    Public Function TrySetNumberFormatX(ByVal range As IRange, _
                ByVal formatString As String) As Boolean
        ' Exceptions propagate only when the sheet's contents are unprotected; on a protected
        ' sheet, a failure returns False.
        Return range.TrySetNumberFormatX(formatString, Not range.Worksheet.ProtectContents)
    End Function

    <Extension>
    Public Function TrySetNumberFormatX(ByVal range As IRange, _
            ByVal formatString As String, ByVal throwExceptions As Boolean) As Boolean
        Try

            range.NumberFormat = formatString
            Return True

        Catch

            ' When the exception is not rethrown, the function ends without a Return and so yields
            ' the default False.
            If throwExceptions Then Throw

        End Try
    End Function

End Module
End Namespace
