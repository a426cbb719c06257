' Progress panel view that shows a view model's title, messages and progress, and turns a Cancel
' button click into a Cancel event. InitialiseView stores the view model, subscribes to its
' property changes and binds the labels and controls. ClosingView removes that subscription, so it
' belongs after InitialiseView. The bar's style and maximum and the wait cursor have no bindings.
' The PropertyChanged handler applies them by hand.
Imports System.ComponentModel

Namespace Fenmetia.Insight
Public NotInheritable Class ProgressUserControl
    Inherits ExtendedUserControl
    Implements IProgressView

    Private _viewModel As IProgressViewModel

    Public Event Cancel As IProgressView.CancelEventHandler Implements IProgressView.Cancel
    Public Event Complete As IProgressView.CompleteEventHandler Implements IProgressView.Complete

    Public ReadOnly Property ViewModel As IProgressViewModel
        Get
            Return _viewModel
        End Get
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub ClosingView() Implements IDataView(Of IProgressViewModel).ClosingView
        ' Removes the handler added in InitialiseView, so later view-model changes no longer touch
        ' this control.
        RemoveHandler _viewModel.PropertyChanged, AddressOf PropertyChanged
    End Sub

    Public Sub InitialiseView(viewModel As IProgressViewModel) Implements IDataView(Of IProgressViewModel).InitialiseView

        _viewModel = viewModel
        AddHandler _viewModel.PropertyChanged, AddressOf PropertyChanged

        DataBindControl(ProgressBar1, "Enabled", _viewModel, "Uploading")
        DataBindControl(LabelMessage, "Text", _viewModel, "ProgressMessage")
        DataBindControl(LabelMessage2, "Text", _viewModel, "ProgressMessage2")
        DataBindControl(LabelTitle, "Text", _viewModel, "Title")
        DataBindControl(ProgressBar1, "Value", _viewModel, "Index")
        DataBindControl(ButtonCancel, "Enabled", _viewModel, "Uploading")

    End Sub

    Public Sub RefreshView() Implements IDataView(Of IProgressViewModel).RefreshView
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        ' Sends this view as sender with empty args; any actual cancelling is up to whoever
        ' handles Cancel.
        RaiseEvent Cancel(Me, EventArgs.Empty)
    End Sub

    Private Sub PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Reacts only to these three property names and ignores all others, since those are
        ' covered by the bindings or unused here.
        If e.PropertyName = "ProgressBarStyle" Then
            ProgressBar1.Style = _viewModel.ProgressBarStyle
        ElseIf e.PropertyName = "Total" Then
            ProgressBar1.Maximum = _viewModel.Total
        ElseIf e.PropertyName = "Uploading" Then
            Me.Cursor = If(_viewModel.Uploading, Cursors.WaitCursor, Cursors.Default)
        End If
    End Sub


End Class
End Namespace
