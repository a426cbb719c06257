' Adds to an integer set the smallest non-negative number it lacks, so {0,1,3} gains 2. The scan
' starts at 0 and ignores negatives.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
    Public Module SortedSet_AddFirstMissingNumber

        <Extension>
        Public Sub AddFirstMissingNumber(collection As ISet(Of Integer))
            Dim expect As Integer = 0
            While collection.Contains(expect) And expect < Integer.MaxValue
                expect += 1
            End While

            ' The lowest available number is added to the set
            collection.Add(expect)
        End Sub

    End Module
End Namespace
