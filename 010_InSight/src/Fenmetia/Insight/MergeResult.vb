' Records which integer indexes a merge inserted, deleted or replaced, and reports the largest
' inserted or deleted one.
Namespace Fenmetia.Insight
Public Class MergeResult

#Region "Properties"

    Public ReadOnly Property MaxIndex As Integer
        Get
            ' Starts at -1, which is what comes back when both sets are Nothing or empty; for
            ' example, deleted {2,5} and inserted {7} give 7. Replaced indexes are not considered.
            Dim result = -1
            If (DeletedIndexes IsNot Nothing AndAlso DeletedIndexes.Any) Then
                result = DeletedIndexes.Max()
            End If
            If (InsertedIndexes IsNot Nothing AndAlso InsertedIndexes.Any) Then
                result = Math.Max(result, InsertedIndexes.Max)
            End If
            Return result
        End Get
    End Property

    Private _insertedIndexes As ISet(Of Integer)

    Public Property InsertedIndexes As ISet(Of Integer)
        Get
            Return _insertedIndexes
        End Get
        Friend Set(value As ISet(Of Integer))
            _insertedIndexes = value
        End Set
    End Property

    Private _deletedIndexes As ISet(Of Integer)

    Public Property DeletedIndexes As ISet(Of Integer)
        Get
            Return _deletedIndexes
        End Get
        Friend Set(value As ISet(Of Integer))
            _deletedIndexes = value
        End Set
    End Property

    ''' <summary>
    ''' Never Nothing, unlike the other two sets.
    ''' </summary>
    Public ReadOnly Property ReplacedIndexes As New SortedSet(Of Integer)

#End Region

End Class
End Namespace
