' Holds a range address and its list of filter entries, both assigned by the constructor.
Namespace Fenmetia.Insight
    Public Class AutoFilterInfo
        Public Property Range As String
        Public Property Filters As List(Of FilterInfo)

        Public Sub New(rangeAddress As String, filters As List(Of FilterInfo))
            Me.Range = rangeAddress
            Me.Filters = filters
        End Sub

    End Class
End Namespace
