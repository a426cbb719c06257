''' <summary>
''' Event data that carries the list object view model an event concerns.
''' </summary>
Friend Class ListObjectEventArgs
    Inherits EventArgs

    Public Sub New(listObject As ListObjectViewModel)
        Me.ListObject = listObject
    End Sub

    Public Property ListObject As ListObjectViewModel
End Class
