Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Provides extension methods for the <see cref="IRange"></see> class.
    ''' </summary>
    Public Module IRange_UnsuppressZeros
        ''' <summary>
        ''' Unsuppresses zeros on a range.
        ''' </summary>
        <Extension()>
        Public Sub UnsuppressZeros(ByVal range As IRange)

            ' A Nothing range shows the resource message to the user instead of raising an error,
            ' and nothing is unsuppressed.
            If range Is Nothing Then
                XDIFMsgBox.ShowMsg(Configuration.ResourceHelper.GetString("Messages\Suppression", "No_Suppression_Range"))
            Else
                SuppressionHelpers.Unsuppress(range)
            End If

        End Sub

    End Module
End Namespace
