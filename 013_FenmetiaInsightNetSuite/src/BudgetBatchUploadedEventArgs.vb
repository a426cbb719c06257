''' <summary>
''' Carries one batch of budgets after it has been written: the budgets sent, their write responses
''' and the batch's position among all batches. These values are added to the item and sheet
''' progress that is handed to the base class. The number of failures is worked out from the
''' responses the first time it is read and is then kept.
''' </summary>
Public Class BudgetBatchUploadedEventArgs
    Inherits ProgressChangedEventArgs

    Private _budgetList As System.Collections.Generic.IEnumerable(Of WebServices.Budget)
    Private _batchIndex As Integer
    Private _batchCount As Integer
    Private _responseList As System.Collections.Generic.IEnumerable(Of WebServices.WriteResponse)
    ''' <summary>
    ''' The value -1 means the count has not been worked out yet. A real count is never negative, so
    ''' this marker cannot be mistaken for a result.
    ''' </summary>
    Private _failedCount As Short = -1

    Public ReadOnly Property BudgetList() As System.Collections.Generic.IEnumerable(Of WebServices.Budget)
        Get
            Return _budgetList
        End Get
    End Property

    ''' <summary>
    ''' Gets the zero-based batch index.
    ''' </summary>
    Public ReadOnly Property BatchIndex() As Integer
        Get
            Return _batchIndex
        End Get
    End Property

    ''' <summary>
    ''' Gets the total batch count.
    ''' </summary>
    Public ReadOnly Property BatchCount() As Integer
        Get
            Return _batchCount
        End Get
    End Property

    Public ReadOnly Property ResponseList() As System.Collections.Generic.IEnumerable(Of WebServices.WriteResponse)
        Get
            Return _responseList
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of item that has failed.
    ''' </summary>
    Public ReadOnly Property FailedCount() As Short
        Get
            ' Counts the responses whose status is not a success, and does this only once. For
            ' example, three responses with one failure give 1, which later reads return without
            ' counting again. With no response list the field stays at -1, so -1 is returned and
            ' the count is tried again on the next read.
            If _failedCount = -1 AndAlso ResponseList IsNot Nothing Then _failedCount = CType((From response In ResponseList Where Not response.status.isSuccess Select response).Count, Short)
            Return _failedCount

        End Get
    End Property

    Public Sub New(currentIndex As Integer, itemCount As Integer, batchIndex As Integer, batchCount As Integer, budgetList As System.Collections.Generic.IEnumerable(Of WebServices.Budget), responseList As System.Collections.Generic.IEnumerable(Of WebServices.WriteResponse), sheetName As String, sheetIndex As Integer, sheetCount As Integer)
        MyBase.New(currentIndex, itemCount, sheetName, sheetIndex, sheetCount)
        _budgetList = budgetList
        _responseList = responseList
        _batchIndex = batchIndex
        _batchCount = batchCount
    End Sub

End Class
