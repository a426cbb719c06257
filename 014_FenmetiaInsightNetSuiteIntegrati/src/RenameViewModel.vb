''' <summary>
''' The name a rename dialog edits.
''' </summary>
Public Interface IRenameViewModel
    Inherits IBaseViewModel

    Property Name As String

End Interface

Public Class RenameViewModel
    Inherits BaseViewModel
    Implements IRenameViewModel

    Private _name As String

    Public Property Name As String Implements IRenameViewModel.Name
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            ' Raised on every set, even when the value is unchanged; the rename view's binding
            ' listens for this name to refresh its text box.
            OnPropertyChanged("Name")
        End Set
    End Property

End Class
