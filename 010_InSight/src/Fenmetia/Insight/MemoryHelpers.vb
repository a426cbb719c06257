Imports System.Diagnostics
Imports System.Windows.Forms

Namespace Fenmetia.Insight
''' <summary>
''' MustInherit with a private constructor means it can be neither instantiated nor subclassed. Only
''' the shared members are usable.
''' </summary>
Public MustInherit Class MemoryHelpers
    Private Sub New()
        'do nothing
    End Sub
    Public Shared Sub CollectGarbage()
        ' The default threshold is 100, meaning about 100 MB.
        CollectGarbage(100)
    End Sub

    Public Shared Sub CollectGarbage(ByVal threshold As Integer)
        'Don't collect garbage when there is less than the threshold (in mb) allocated to our process
        Dim memUsed As Int64 = GC.GetTotalMemory(False)

        ' Computed in Integer arithmetic, so threshold must stay below 2098. A threshold of 100
        ' gives 102,400,000 bytes.
        If memUsed > (threshold * 1000 * 1024) Then

            GC.Collect()

            ' Passing True waits for collection before measuring, so the difference reflects this
            ' collection.
            Dim finalMemUsed As Int64 = GC.GetTotalMemory(True)

            Trace.WriteLine( _
                    "Garbage collection performed. " + ((memUsed - finalMemUsed) \ 1024).ToString("#,##0") + " kb collected, " + _
                        (finalMemUsed \ 1024).ToString("#,##0") + " kb remains in use.", "System"
                    )

            ' Pumps pending window messages after the collection pause.
            Application.DoEvents()

        End If
    End Sub

    ''' <summary>
    ''' Rounds to the number of significant digits specified.
    ''' </summary>
    ''' <param name="target">Target number to be rounded.</param>
    ''' <param name="digits">Desired number of decimal places.</param>
    ''' <remarks></remarks>
    Private Shared Function RoundSignificantFigures(ByVal target As Double, ByVal digits As Integer) As Double
        ' For example, 1234.5 with 2 digits: the shift is 10^4, 0.12345 rounds to 0.12, and the
        ' result is 1200.
        Dim shift As Double = Math.Pow(10, Math.Floor(Math.Log10(Math.Abs(target))) + 1)
        Return shift * Math.Round(target / shift, digits)
    End Function

    ''' <summary>
    ''' Gets the memory description for the number of bytes specified.
    ''' </summary>
    ''' <param name="bytes">Number of bytes.</param>
    ''' <remarks></remarks>
    Public Shared Function GetMemoryDescription(ByVal bytes As Long) As String
        ' Boundaries are exclusive, so exactly 1024 bytes prints "1024 bytes". For example,
        ' 5,000,000 bytes is 4.77 MB, which rounds to "5 MB". Gigabytes keep two decimals.
        If bytes > 1024 Then
            Dim kb As Double = bytes / 1024
            If kb > 1024 Then
                kb /= 1024
                If kb > 1024 Then
                    'return as gigabytes
                    Return (kb / 1024).ToString("0.00") + " GB"
                Else
                    'return as megabytes
                    kb = Math.Round(kb, 0)
                    Return CStr(kb) + " MB"
                End If
            Else
                'return as kilobytes
                Return kb.ToString("0") + " KB"
            End If
        Else
            'return as bytes
            Return CStr(bytes) + " bytes"
        End If
    End Function

End Class
End Namespace
