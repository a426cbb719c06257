Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Provides extension methods for the <see cref="IRange"/> class.
    ''' </summary>
    Public Module IRange_SleepWhileValue

        ''' <summary>
        ''' Sleeps until the cell no longer shows the given value (as the server's values arrive).
        ''' </summary>
        <Extension()>
        Public Sub SleepWhileValue(ByVal range As IRange, ByVal value As Object)
            While Object.Equals(range.Value, value)
                Thread.Sleep(1)
            End While
        End Sub

    End Module

End Namespace
