Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
    ''' <summary>
    ''' Provides extension methods for the <see cref="IRange"></see> class.
    ''' </summary>
    Public Module IRange_SuppressZeros
        ''' <summary>
        ''' Suppresses zeros on a range.
        ''' </summary>
        <Extension()>
        Public Sub SuppressZeros(ByVal range As IRange)

            ' There is no Nothing check here, unlike UnsuppressZeros; range goes straight to
            ' SuppressionHelpers.
            SuppressionHelpers.SuppressRange(range)

        End Sub

    End Module
End Namespace
