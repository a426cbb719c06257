' Wraps the host's built-in dialog collection and single dialogs. Dialogs looks up a dialog by
' passing an xlBuiltInDialog value straight to the host collection's default member. It applies no
' offset, and it wraps the result as a Dialog through GetChildObject. Dialog.Show then forwards up
' to thirty arguments to the host. Every call on COMObject is late bound, so a wrong member or
' argument shows up only at run time.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Dialogs
    Inherits ExcelObject
    Implements IDialogs

    Public Sub New(COMDialogs As Object, parent As ExcelObject)
        MyBase.New(COMDialogs, parent)
    End Sub

    Public ReadOnly Property Count As Integer Implements IDialogs.Count
        Get
            ' Count is read from the host collection each time; nothing is cached here.
            Return COMObject.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As xlBuiltInDialog) As IDialog Implements IDialogs.Item
        Get
            ' Unlike the zero-based Item of Filters and FormatConditions, the enum value goes to
            ' the host unchanged, so Item(x) asks the host for exactly x.
            Return GetChildObject(Of Dialog)(COMObject(index))
        End Get
    End Property

End Class

Public Class Dialog
    Inherits ExcelObject
    Implements IDialog

    ''' <summary>
    ''' The thirty optional parameters let callers pass any leading set of the host's dialog
    ''' arguments by position; any left out default to Nothing.
    ''' </summary>
    Public Function Show(Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Boolean Implements IDialog.Show
        ' Every argument, given or not, passes through MissingHelper.Resolve before the late-bound
        ' call, and the host's result is converted to Boolean on return.
        Return COMObject.Show(MissingHelper.Resolve(Arg1), MissingHelper.Resolve(Arg2), MissingHelper.Resolve(Arg3), MissingHelper.Resolve(Arg4), MissingHelper.Resolve(Arg5), MissingHelper.Resolve(Arg6), MissingHelper.Resolve(Arg7), MissingHelper.Resolve(Arg8), MissingHelper.Resolve(Arg9), MissingHelper.Resolve(Arg10), MissingHelper.Resolve(Arg11), MissingHelper.Resolve(Arg12), MissingHelper.Resolve(Arg13), MissingHelper.Resolve(Arg14), MissingHelper.Resolve(Arg15), MissingHelper.Resolve(Arg16), MissingHelper.Resolve(Arg17), MissingHelper.Resolve(Arg18), MissingHelper.Resolve(Arg19), MissingHelper.Resolve(Arg20), MissingHelper.Resolve(Arg21), MissingHelper.Resolve(Arg22), MissingHelper.Resolve(Arg23), MissingHelper.Resolve(Arg24), MissingHelper.Resolve(Arg25), MissingHelper.Resolve(Arg26), MissingHelper.Resolve(Arg27), MissingHelper.Resolve(Arg28), MissingHelper.Resolve(Arg29), MissingHelper.Resolve(Arg30))
    End Function

    Public Sub New(COMDialog As Object, parent As ExcelObject)
        MyBase.New(COMDialog, parent)
    End Sub
End Class
