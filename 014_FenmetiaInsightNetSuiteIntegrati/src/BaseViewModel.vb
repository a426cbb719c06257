Imports System.ComponentModel

''' <summary>
''' The change notification the view models share.
''' </summary>
Public Interface IBaseViewModel
    Inherits INotifyPropertyChanged
End Interface

''' <summary>
''' Raises PropertyChanged for the view models that inherit it (OnPropertyChanged with the
''' property's name).
''' </summary>
Public Class BaseViewModel
    Implements IBaseViewModel

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

End Class
