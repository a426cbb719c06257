' Bindable progress state: an index against a total, bar style, two messages, a title and an
' uploading flag, plus a derived percentage.
Imports System.ComponentModel

Namespace Fenmetia.Insight
Public Interface IProgressViewModel
    Inherits INotifyPropertyChanged

    Property Index As Integer
    Property ProgressBarStyle As ProgressBarStyle
    Property ProgressMessage As String
    Property ProgressMessage2 As String
    Property Title As String
    Property Total As Integer
    Property Uploading As Boolean
    ReadOnly Property Percentage As Double

End Interface
End Namespace
