' Extends IBudgetUpload with change notification and two UI flags, ShowHiddenCellsCheckbox and
' Uploading.
Imports System.ComponentModel

Public Interface IBudgetUploadViewModel
    Inherits IBudgetUpload, INotifyPropertyChanged

#Region " Properties "

    Property ShowHiddenCellsCheckbox As Boolean
    Property Uploading As Boolean

#End Region

End Interface
