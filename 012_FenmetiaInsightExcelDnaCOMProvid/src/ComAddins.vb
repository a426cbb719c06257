' Wraps the COM add-in collection and its items. ComAddins looks up an entry by zero-based
' position or by name and returns it as a ComAddin, whose Connect and Object properties pass
' straight through to the native add-in.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Public Class ComAddins : Inherits ExcelObject : Implements ICOMAddins

    Public Function Item(index As Integer) As ICOMAddin Implements ICOMAddins.Item
        ' Shifts to the collection's one-based indexing, so Item(0) reads native entry 1. The name
        ' overload below passes its key unchanged.
        Return GetChildObject(Of ComAddin)(COMObject(index + 1))
    End Function

    Public Function Item(name As String) As ICOMAddin Implements ICOMAddins.Item
        Return GetChildObject(Of ComAddin)(COMObject(name))
    End Function

    Public Sub New(COMCOMAddins As Object, parent As ExcelObject)
        MyBase.New(COMCOMAddins, parent)
    End Sub

End Class

Public Class ComAddin : Inherits ExcelObject : Implements ICOMAddin

    Public Sub New(COMCOMAddin As Object, parent As ExcelObject)
        MyBase.New(COMCOMAddin, parent)
    End Sub

    Public Property Connect As Boolean Implements ICOMAddin.Connect
        Get
            Return COMObject.Connect
        End Get
        Set(value As Boolean)
            COMObject.Connect = value
        End Set
    End Property

    Public Property [Object] As Object Implements ICOMAddin.Object
        Get
            Return COMObject.Object
        End Get
        Set(value As Object)
            COMObject.Object = value
        End Set
    End Property
End Class
