''' <summary>
''' Carries one batch of budgets that is about to be written: the budgets in the batch and its
''' zero-based position among all batches. These are added to the item and sheet progress that is
''' passed to the base class. Unlike the uploaded version, it holds no responses and no failure
''' count.
''' </summary>
Public Class BudgetBatchUploadingEventArgs
    Inherits ProgressChangedEventArgs

    Private _budgetList As System.Collections.Generic.IEnumerable(Of WebServices.Budget)
    Private _batchIndex As Integer
    Private _batchCount As Integer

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

    Public Sub New(currentIndex As Integer, itemCount As Integer, batchIndex As Integer, batchCount As Integer, budgetList As System.Collections.Generic.IEnumerable(Of WebServices.Budget), sheetName As String, sheetIndex As Integer, sheetCount As Integer)
        ' Item and sheet progress go to the base constructor unchanged. The batch values are
        ' stored as given with no range check, so batchIndex is not held below batchCount.
        MyBase.New(currentIndex, itemCount, sheetName, sheetIndex, sheetCount)
        _budgetList = budgetList
        _batchIndex = batchIndex
        _batchCount = batchCount
    End Sub

End Class
