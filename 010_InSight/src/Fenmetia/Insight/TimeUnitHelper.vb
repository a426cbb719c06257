Namespace Fenmetia.Insight
    ''' <summary>
    ''' Operations on time units
    ''' </summary>
    Public Class TimeUnitHelper

        ''' <summary>
        ''' Gets the total seconds from a time value and unit
        ''' </summary>
        ''' <param name="value">The value of the timespan</param>
        ''' <param name="unit">The unit of the timespan</param>
        ''' <returns>The total seconds</returns>
        Public Shared Function GetTotalSeconds(value As Integer, unit As TimeUnit) As Integer
            Select Case unit
                ' A month counts as 30 days, so 1 month is 2,592,000 seconds. Above 828 months the
                ' result exceeds Integer and CInt throws OverflowException.
                Case TimeUnit.Month : Return CInt(New TimeSpan(value * 30, 0, 0, 0).TotalSeconds)
                ' Negative values give negative seconds.
                Case TimeUnit.Day : Return CInt(New TimeSpan(value, 0, 0, 0).TotalSeconds)
                Case TimeUnit.Hour : Return CInt(New TimeSpan(value, 0, 0).TotalSeconds)
                Case TimeUnit.Minute : Return CInt(New TimeSpan(0, value, 0).TotalSeconds)
                Case TimeUnit.Second : Return CInt(New TimeSpan(0, 0, value).TotalSeconds)
                Case Else : Throw New NotSupportedException("TimeUnit not supported")
            End Select
        End Function
    End Class
End Namespace
