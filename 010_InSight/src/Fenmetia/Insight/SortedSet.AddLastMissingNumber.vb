Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
    Public Module SortedSet_AddLastMissingNumber

        <Extension>
        Public Sub AddHighestMissingNumber(collection As ISet(Of Integer), maxValue As Integer)
            ' Counts down from maxValue to the first free number, e.g. {5, 4} with 5 adds 3. It
            ' stops at 0, and a maxValue below 1 is added as is.
            Dim expect As Integer = maxValue
            While collection.Contains(expect) And expect > 0
                expect -= 1
            End While

            ' The highest available number up to maxValue is added to the set
            collection.Add(expect)
        End Sub

    End Module
End Namespace
