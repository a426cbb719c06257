Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The engine has no dialogs; every member throws NotImplementedException.
''' </summary>
Public Class _Dialogs
	Inherits ExcelObject
	Implements IDialogs

    Public Overrides ReadOnly Property Application As IApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Count throws too, so code cannot size a loop over the dialogs from it.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IDialogs.Count
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The index is an xlBuiltInDialog value rather than a position; dialogs(someBuiltInDialog)
    ''' calls this Default getter, which throws before the index is examined, so no dialog object is
    ''' ever returned.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As xlBuiltInDialog) As IDialog Implements IDialogs.Item
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

''' <summary>
''' _Dialogs.Item throws rather than handing out instances of this class, so code reaches Show only
''' on a Dialog it constructs directly.
''' </summary>
Public Class Dialog
	Inherits ExcelObject
	Implements IDialog

    Public Overrides ReadOnly Property Application As IApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' All thirty arguments are optional Object values defaulting to Nothing, so a call may pass
    ''' any subset positionally or by name; none is inspected, and the Boolean result is never
    ''' produced because the body throws first.
    ''' </summary>
    Public Function Show(Optional ByVal Arg1 As Object = Nothing, Optional ByVal Arg2 As Object = Nothing, Optional ByVal Arg3 As Object = Nothing, Optional ByVal Arg4 As Object = Nothing, Optional ByVal Arg5 As Object = Nothing, Optional ByVal Arg6 As Object = Nothing, Optional ByVal Arg7 As Object = Nothing, Optional ByVal Arg8 As Object = Nothing, Optional ByVal Arg9 As Object = Nothing, Optional ByVal Arg10 As Object = Nothing, Optional ByVal Arg11 As Object = Nothing, Optional ByVal Arg12 As Object = Nothing, Optional ByVal Arg13 As Object = Nothing, Optional ByVal Arg14 As Object = Nothing, Optional ByVal Arg15 As Object = Nothing, Optional ByVal Arg16 As Object = Nothing, Optional ByVal Arg17 As Object = Nothing, Optional ByVal Arg18 As Object = Nothing, Optional ByVal Arg19 As Object = Nothing, Optional ByVal Arg20 As Object = Nothing, Optional ByVal Arg21 As Object = Nothing, Optional ByVal Arg22 As Object = Nothing, Optional ByVal Arg23 As Object = Nothing, Optional ByVal Arg24 As Object = Nothing, Optional ByVal Arg25 As Object = Nothing, Optional ByVal Arg26 As Object = Nothing, Optional ByVal Arg27 As Object = Nothing, Optional ByVal Arg28 As Object = Nothing, Optional ByVal Arg29 As Object = Nothing, Optional ByVal Arg30 As Object = Nothing) As Boolean Implements IDialog.Show
        Throw New NotImplementedException()
    End Function
End Class
