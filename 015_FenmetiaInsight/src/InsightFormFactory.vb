Imports System.Windows.Forms

Namespace Fenmetia.Insight
''' <summary>
''' At most one form is cached per control type T. Further calls return that same form for as long
''' as it is valid.
''' </summary>
Public Class InsightFormFactory

  Private Shared Property VisibleControls As New Dictionary(Of Type, Form)

  ''' <summary>
  ''' Provides a sizeable InsightForm.
  ''' Remarks: This code needs to be in Insight.Windows due to coupling with InsightForm.
  ''' </summary>
  ''' <typeparam name="T">A type that derives from Insight.ExtendedUserControl.</typeparam>
  ''' <param name="title">The title to be displayed for the InsightForm.</param>
  ''' <returns>An InsightForm.</returns>
  Public Shared Function GetSizeableInsightForm(Of T As Insight.ExtendedUserControl)(title As String) As InsightForm(Of T)
    ' An existing form keeps its old title, because Text is only set on creation. The border
    ' settings are applied on every call, so this also changes a form first obtained as fixed.
    Dim form = GetInsightForm(Of T)(title)
    With form
      .FormBorderStyle = FormBorderStyle.Sizable
      .MinimizeBox = False
      .AutoSize = False
    End With

    Return form
  End Function

  ''' <summary>
  ''' Provides a fixed size InsightForm.
  ''' Remarks: This code needs to be in Insight.Windows due to coupling with InsightForm.
  ''' </summary>
  ''' <typeparam name="T">A type that derives from Insight.ExtendedUserControl.</typeparam>
  ''' <param name="title">The title to be displayed for the InsightForm.</param>
  ''' <returns>An InsightForm.</returns>
  Public Shared Function GetFixedInsightForm(Of T As Insight.ExtendedUserControl)(title As String) As InsightForm(Of T)
    Dim form = GetInsightForm(Of T)(title)
    With form
      .MaximizeBox = False
      .MinimizeBox = False
    End With

    Return form
  End Function

  Private Shared Function GetInsightForm(Of T As Insight.ExtendedUserControl)(title As String) As InsightForm(Of T)
    ' This cast cannot fail. Only this method adds entries, and it always stores an InsightForm(Of
    ' T) under GetType(T).
    Dim form As InsightForm(Of T) = DirectCast(GetVisibleForm(GetType(T)), InsightForm(Of T))

    If (form Is Nothing) Then
      form = New InsightForm(Of T)(New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, True))
      form.Text = title
      ' The form cannot shrink below the size of its hosted control.
      form.MinimumSize = form.Controls(0).Size
      AddHandler form.FormClosed, AddressOf FormClosed
      VisibleControls.Add(GetType(T), form)
      AddHandler DirectCast(form.ChildControl, Insight.ExtendedUserControl).ResizeHost, AddressOf form.ChildControl_ResizeHost
    End If

    Return form
  End Function

  Private Shared Function GetVisibleForm(type As Type) As Form

    Dim form As Form = Nothing
    If VisibleControls.ContainsKey(type) Then
      ' returns the form with type.Name if it is valid i.e., exists and is visible,
      ' otherwise calls removeVisibleForm and returns nothing
      Dim subform As Form = VisibleControls(type)
      ' A form that was never shown has no handle yet. It counts as invalid and is replaced by a
      ' new one.
      If IsValidForm(subform) Then
        form = subform
      Else
        RemoveVisibleForm(type)
      End If
    End If
    Return form

  End Function 'GetVisibleForm

  Private Shared Function IsValidForm(f As Form) As Boolean
    'Use the !f.IsDisposed test for debuggind only!
    'For whatever reason it is true after f is closed
    'The problem is user has closed the form because
    'form objects are destroyed.

    Dim valid = Not f.IsDisposed AndAlso f.IsHandleCreated
    Return valid
  End Function
  Private Shared Sub RemoveVisibleForm(type As Type)
    If VisibleControls.ContainsKey(type) Then
      VisibleControls.Remove(type)
    End If
  End Sub

  Private Shared Sub FormClosed(sender As Object, e As FormClosedEventArgs)
    ' The key is recovered from the form's generic argument, which matches GetType(T) used when
    ' the form was added.
    RemoveVisibleForm(sender.GetType.GetGenericArguments()(0))
  End Sub
End Class
End Namespace
