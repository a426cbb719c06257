Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Provides extension methods for the <see cref="IRange"></see> class.
    ''' </summary>
    Public Module IRange_IsSuppressionTrigger

#Region " Members "

        ''' <summary>
        ''' Returns <c>True</c> if the the specified <paramref name="range"></paramref> is
        ''' a zero suppression trigger range; otherwise, returns <c>False</c>.
        ''' </summary>
        ''' <param name="range">The range to test.</param>
        <Extension()>
        Public Function IsSuppressionTrigger(ByVal range As IRange) As Boolean

            Dim isTrigger As Boolean = False

            Using sheet = range.Worksheet.Clone

                ' Only the trigger names NameManager returns for this range's worksheet are
                ' tested.
                Dim suppressionRanges = NameManager.GetZeroSuppressionTriggerNames(sheet)

                For Each name In suppressionRanges

                    Dim zeroSupressionRange = name.RefersToRange

                    ' Names that do not refer to a range are skipped.
                    If zeroSupressionRange Is Nothing Then Continue For

                    Using triggerRange As IRange = zeroSupressionRange.Clone
                        If triggerRange.Intersects(range) Then
                            ' The loop does not stop at the first hit, so every trigger range is
                            ' still cloned and released.
                            isTrigger = True
                        End If
                    End Using

                Next

            End Using

            Return isTrigger

        End Function

#End Region

    End Module
End Namespace
