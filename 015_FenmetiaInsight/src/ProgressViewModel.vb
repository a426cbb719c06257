' Holds progress-dialog state and raises PropertyChanged only when a property's value actually
' changes. Index and Total guard each other so that Index never exceeds Total. Callers must
' therefore raise Total before advancing Index, and lower Index before shrinking Total. Percentage
' is worked out on every read from Index and Total and raises no notification of its own.
Imports System.ComponentModel

Namespace Fenmetia.Insight
Public Class ProgressViewModel
    Implements IProgressViewModel

    Private _progressBarStyle As ProgressBarStyle
    Private _progressMessage As String
    Private _progressMessage2 As String
    Private _value As Integer
    Private _title As String
    Private _total As Integer
    Private _uploading As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements IProgressViewModel.PropertyChanged

    Public Property Index As Integer Implements IProgressViewModel.Index
        Set(ByVal value As Integer)
            ' Setting Index to its current value returns early without checking or notifying. With
            ' Total 10, setting Index to 11 throws.
            If _value <> value Then
                If value > _total Then
                    Throw New ArgumentException("Value cannot be more than total.")
                End If
                _value = value
                OnPropertyChanged("Index")
            End If
        End Set
        Get
            Return _value
        End Get
    End Property

    Public Property ProgressBarStyle As ProgressBarStyle Implements IProgressViewModel.ProgressBarStyle
        Set(ByVal value As ProgressBarStyle)
            If _progressBarStyle <> value Then
                _progressBarStyle = value
                OnPropertyChanged("ProgressBarStyle")
            End If
        End Set
        Get
            Return _progressBarStyle
        End Get
    End Property

    Public Property ProgressMessage As String Implements IProgressViewModel.ProgressMessage
        Set(ByVal value As String)
            If _progressMessage <> value Then
                _progressMessage = value
                OnPropertyChanged("ProgressMessage")
            End If
        End Set
        Get
            Return _progressMessage
        End Get
    End Property

    Public Property ProgressMessage2 As String Implements IProgressViewModel.ProgressMessage2
        Set(ByVal value As String)
            If _progressMessage2 <> value Then
                _progressMessage2 = value
                OnPropertyChanged("ProgressMessage2")
            End If
        End Set
        Get
            Return _progressMessage2
        End Get
    End Property

    Public Property Title As String Implements IProgressViewModel.Title
        Set(ByVal value As String)
            If _title <> value Then
                _title = value
                OnPropertyChanged("Title")
            End If
        End Set
        Get
            Return _title
        End Get
    End Property

    Public Property Total As Integer Implements IProgressViewModel.Total
        Set(ByVal value As Integer)
            If _total <> value Then
                ' With Index 5, setting Total to 4 throws until Index has been lowered first.
                If value < _value Then
                    Throw New ArgumentException("Total cannot be less than value.")
                End If
                _total = value
                OnPropertyChanged("Total")
            End If
        End Set
        Get
            Return _total
        End Get
    End Property

    Public Property Uploading As Boolean Implements IProgressViewModel.Uploading
        Set(ByVal value As Boolean)
            If _uploading <> value Then
                _uploading = value
                OnPropertyChanged("Uploading")
            End If
        End Set
        Get
            Return _uploading
        End Get
    End Property

    Public ReadOnly Property Percentage As Double Implements IProgressViewModel.Percentage
        Get
            ' The / operator on Integers yields a Double, so Index 3 of Total 4 gives 75. With
            ' both at 0 the result is NaN rather than an exception.
            Return (Index / Total) * 100
        End Get
    End Property

    ''' <summary>
    ''' Raised synchronously on the setter's thread, after the new value has already been stored.
    ''' </summary>
    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
End Namespace
