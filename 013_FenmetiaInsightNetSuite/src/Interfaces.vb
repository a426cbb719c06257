''' <summary>
''' Event-argument types passed from an upload process to its listeners: completion carries an item
''' count and a sheet name, while progress carries item and sheet positions and lets handlers
''' cancel. Only ProgressChangedEventArgs has a settable member, ItemIndex, so one instance can be
''' updated as items advance; every other value is fixed at construction.
''' </summary>
Public Class CompletedEventArgs
    Inherits EventArgs

    Private _itemCount As Integer

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _itemCount
        End Get
    End Property

    Private _sheetName As String

    Public ReadOnly Property SheetName As String
        Get
            Return _sheetName
        End Get
    End Property

    Public Sub New(itemCount As Integer)
        _itemCount = itemCount
    End Sub

End Class

''' <summary>
''' For notifying the main program when a given instance of the Import control (uploader) has loaded the user selected file.
''' This indicates that the process has concluded successfuly and that the next step of the process may proceed (for example: show post grid)
''' </summary>
''' <remarks></remarks>
Public Class UploadCompleteEventArgs
    Inherits EventArgs

    Private _itemCount As Integer

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _itemCount
        End Get
    End Property

    Private _sheetName As String

    Public ReadOnly Property SheetName As String
        Get
            Return _sheetName
        End Get
    End Property

    Public Sub New(itemCount As Integer, sheetName As String)
        _itemCount = itemCount
        _sheetName = sheetName
    End Sub

End Class

''' <summary>
''' Inherits CancelEventArgs, so a handler can set Cancel to ask the sender to stop; whether work
''' actually stops is up to the code raising the event.
''' </summary>
Public Class ProgressChangedEventArgs
    Inherits System.ComponentModel.CancelEventArgs

    Private _itemIndex As Integer

    Public Property ItemIndex As Integer
        Get
            Return _itemIndex
        End Get
        Set(value As Integer)
            _itemIndex = value
        End Set
    End Property

    Private _ItemCount As Integer

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _ItemCount
        End Get
    End Property

    ''' <summary>
    ''' Whole-number percentage, truncated by Int: index 7 of 20 gives 35, and index 1 of 3 gives
    ''' 33.33, then 33. A zero ItemCount returns 0 rather than dividing by zero.
    ''' </summary>
    Public ReadOnly Property PercentProgress As Integer
        Get
            If Me.ItemCount = 0 Then
                Return 0
            Else
                Return Int(Me.ItemIndex / Me.ItemCount * 100)
            End If

        End Get
    End Property

    Private _SheetName As String

    Public ReadOnly Property SheetName As String
        Get
            Return _SheetName
        End Get
    End Property

    Private _SheetCount As Integer

    Public ReadOnly Property SheetCount As Integer
        Get
            Return _SheetCount
        End Get
    End Property

    Private _SheetIndex As Integer

    Public ReadOnly Property SheetIndex As Integer
        Get
            Return _SheetIndex
        End Get
    End Property

    ''' <summary>
    ''' Parameters are Object and convert implicitly on assignment, so a value that cannot become an
    ''' Integer or a String throws InvalidCastException at construction.
    ''' </summary>
    Public Sub New(currentindex As Object, itemCount As Object, sheetName As Object, sheetIndex As Object, sheetCount As Object)
        _itemIndex = currentindex
        _ItemCount = itemCount
        _SheetName = sheetName
        _SheetIndex = sheetIndex
        _SheetCount = sheetCount
    End Sub
End Class
