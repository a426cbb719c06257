Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Provides extension methods for the <see cref="IRange"/> class.
    ''' </summary>
    Public Module IRange_SleepWhileNA

        ''' <summary>
        ''' Sleeps until the cell no longer returns #N/A
        ''' </summary>
        ''' <param name="range">The range that might contain the #N/A</param>
        <Extension()>
        Public Sub SleepWhileNA(ByVal range As IRange)
            ' All waiting is done by SleepWhileValue. This method only supplies the fixed value it
            ' waits on.
            IRange_SleepWhileValue.SleepWhileValue(range, -2146826246)
        End Sub

    End Module

End Namespace
