''' <summary>
''' Pairs a creation time, taken at construction, with a maximum age.
''' </summary>
Public Class CachePolicy
    Public Sub New()
        Timestamp = DateTime.Now
        MaxAge = TimeSpan.MinValue
    End Sub

    Public Property Timestamp As Date

    Public Property MaxAge As TimeSpan
End Class
