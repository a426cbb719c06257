''' <summary>
''' Holds one mutable key value of any type behind the ICacheKey interface and renders it as text as
''' "Value = " followed by the value's own ToString.
''' </summary>
Public Class CacheKey(Of T)
    Implements Fenmetia.Insight.ICacheKey(Of T)

    Public Sub New(value As T)
        _value = value
    End Sub

    Private _value As T
    Public Property Value As T Implements ICacheKey(Of T).Value
        Get
            Return _value
        End Get
        Set(value As T)
            _value = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return "Value = " & Value.ToString()
    End Function
End Class
