' Presents a command-bar control collection as ICommandBarControls and as a zero-based
' IIndexEnumerable. Add and both Item lookups first obtain the native control and then pick a
' wrapper by control type: buttons become CommandBarButton and popups become CommandBarPopup. Only
' Add maps dropdowns, and it wraps them as the base CommandBarControl. Enumeration is handed to
' IndexEnumerator, which is given this collection through Count and the integer Item.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Public Class CommandBarControls : Inherits ExcelObject : Implements ICommandBarControls, IIndexEnumerable(Of ICommandBarControl)

    Public Shadows Function Clone() As ICommandBarControls Implements ICommandBarControls.Clone
        ' DirectCast requires the base clone to be a CommandBarControls instance, otherwise
        ' InvalidCastException is raised.
        Return DirectCast(MyBase.Clone(), CommandBarControls)
    End Function

    Public Sub New(COMCommandBarControls As Object)
        MyBase.New(COMCommandBarControls)
    End Sub

    Public Sub New(COMCommandBarControls As Object, parent As ExcelObject)
        MyBase.New(COMCommandBarControls, parent)
    End Sub

    Public Function Add(Optional type As Interfaces.Excel.MsoControlType = MsoControlType.msoControlButton, Optional id As Integer = -1, Optional parameter As Object = Nothing, Optional before As Object = Nothing, Optional temporary As Boolean = False) As ICommandBarControl Implements ICommandBarControls.Add
        ' The native Add runs before the type check below, so for an unsupported type the control
        ' already exists when ArgumentException is thrown. The id is resolved against its own -1
        ' default, while temporary is passed directly.
        Dim nativeControl = COMObject.Add(type, MissingHelper.Resolve(id, -1), MissingHelper.Resolve(parameter), MissingHelper.Resolve(before), temporary)

        Select Case type
            Case MsoControlType.msoControlButton
                Return GetChildObject(Of CommandBarButton)(nativeControl)
            Case MsoControlType.msoControlPopup
                Return GetChildObject(Of CommandBarPopup)(nativeControl)
            Case MsoControlType.msoControlDropdown
                Return GetChildObject(Of CommandBarControl)(nativeControl)
            Case Else
                Throw New ArgumentException("Not Supported")
        End Select
    End Function

    Public ReadOnly Property Count As Integer Implements ICommandBarControls.Count, IIndexEnumerable(Of ICommandBarControl).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As ICommandBarControl Implements IIndexEnumerable(Of ICommandBarControl).Item, ICommandBarControls.Item
        Get
            ' The zero-based index is shifted to one-based, so Item(0) reads native control 1. The
            ' wrapper is chosen from the control's own Type, not from how the control was added.
            Dim button = COMObject(index + 1)

            Select Case CType(button.Type, MsoControlType)
                Case MsoControlType.msoControlButton
                    Return GetChildObject(Of CommandBarButton)(button)
                Case MsoControlType.msoControlPopup
                    Return GetChildObject(Of CommandBarPopup)(button)
                ' Any type other than button or popup throws here, dropdowns included, even though
                ' Add can wrap a dropdown.
                Case Else
                    Throw New NotImplementedException
            End Select
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As ICommandBarControl Implements ICommandBarControls.Item
        Get
            ' Looks up the control by name with no index shift, then applies the same type
            ' dispatch as the integer overload.
            Dim button = COMObject(name)

            Select Case CType(button.Type, MsoControlType)
                Case MsoControlType.msoControlButton
                    Return GetChildObject(Of CommandBarButton)(button)
                Case MsoControlType.msoControlPopup
                    Return GetChildObject(Of CommandBarPopup)(button)
                Case Else
                    Throw New NotImplementedException
            End Select
        End Get
    End Property

    Private Function GetEnumeratorBase() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of ICommandBarControl) Implements IEnumerable(Of ICommandBarControl).GetEnumerator
        Return New IndexEnumerator(Of ICommandBarControl)(Me)
    End Function

End Class
