' Holds the bindable state of the budget upload view: whether an upload is running, the sheets on
' offer and two display options. Each setter stores its value and then raises PropertyChanged with
' the property's name so a bound view refreshes. Sheets is filtered on read by HideInvalidSheets,
' so changing that flag also raises a change for Sheets.
Option Explicit On

Imports System.ComponentModel

Public Class BudgetUploadViewModel
    Implements IBudgetUploadViewModel


    Private _uploading As Boolean
    Private _progressMessage As String
    Private _sheets As IEnumerable(Of BudgetUploadSheet)
    ''' <summary>
    ''' Both options start switched on, so hidden cells are excluded and invalid sheets are hidden
    ''' until the user changes them.
    ''' </summary>
    Private _excludeHiddenCells As Boolean = True
    Private _hideInvalidSheets As Boolean = True

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Uploading As Boolean Implements IBudgetUploadViewModel.Uploading
        Get
            Return _uploading
        End Get
        Set(value As Boolean)
            _uploading = value
            OnPropertyChanged("Uploading")
        End Set
    End Property

    Public Property Sheets As IEnumerable(Of BudgetUploadSheet) Implements IBudgetUploadViewModel.Sheets
        Get
            ' Filtering runs on every read and returns a new list of only valid sheets, while
            ' _sheets keeps the full set, so turning the flag off shows every sheet again.
            If HideInvalidSheets = True Then
                Return _sheets.Where(Function(item) item.IsValid).ToList
            Else
                Return _sheets
            End If
        End Get
        Set(value As IEnumerable(Of BudgetUploadSheet))
            _sheets = value
            OnPropertyChanged("Sheets")
        End Set
    End Property

    Public Property ExcludeHiddenCells As Boolean Implements IBudgetUploadViewModel.ExcludeHiddenCells
        Get
            Return _excludeHiddenCells
        End Get
        Set(value As Boolean)
            _excludeHiddenCells = value
            OnPropertyChanged("ExcludeHiddenCells")
        End Set
    End Property

    Public Property HideInvalidSheets As Boolean Implements IBudgetUploadViewModel.HideInvalidSheets
        Get
            Return _hideInvalidSheets
        End Get
        Set(value As Boolean)
            _hideInvalidSheets = value
            OnPropertyChanged("HideInvalidSheets")
            ' Sheets is derived from this flag, so bound views must be told to read it again.
            OnPropertyChanged("Sheets")
        End Set
    End Property

    ''' <summary>
    ''' This is an auto-property, so changing it raises no PropertyChanged.
    ''' </summary>
    Public Property ShowHiddenCellsCheckbox As Boolean = True Implements IBudgetUploadViewModel.ShowHiddenCellsCheckbox

    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

End Class
