' Specializes CommandBarControl for buttons. It adds the FaceId icon number, read and written on
' the late-bound control, and a Clone typed as ICommandBarButton.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Public Class CommandBarButton : Inherits CommandBarControl : Implements ICommandBarButton

    Public Shadows Function Clone() As ICommandBarButton Implements ICommandBarButton.Clone
        ' DirectCast needs the base clone to really be a CommandBarButton, and any other type
        ' raises InvalidCastException.
        Return DirectCast(MyBase.Clone(), CommandBarButton)
    End Function

    Public Sub New(COMCommandBarButton As Object)
        MyBase.New(COMCommandBarButton)
    End Sub

    Public Sub New(COMCommandBarButton As Object, parent As ExcelObject)
        MyBase.New(COMCommandBarButton, parent)
    End Sub

    Public Property FaceId As Integer Implements ICommandBarButton.FaceId
        Get
            Return COMObject.FaceId
        End Get
        Set(value As Integer)
            COMObject.FaceId = value
        End Set
    End Property

End Class
