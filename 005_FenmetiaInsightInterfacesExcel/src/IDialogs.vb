''' <summary>
''' Declares access to the host's built-in dialogs. IDialogs is indexed by an xlBuiltInDialog value
''' rather than a plain number, so a caller picks a dialog by its enum constant. The returned
''' IDialog has a single member, Show, which takes up to 30 optional Object arguments, each
''' defaulting to Nothing, and reports its outcome as a Boolean. Unlike most collections in these
''' files, IDialogs is not enumerable; it only offers Count and the enum-keyed indexer.
''' </summary>
Public Interface IDialog
    Inherits IExcelObject


    Function Show(Optional ByVal Arg1 As Object = Nothing, Optional ByVal Arg2 As Object = Nothing, Optional ByVal Arg3 As Object = Nothing, Optional ByVal Arg4 As Object = Nothing, Optional ByVal Arg5 As Object = Nothing, Optional ByVal Arg6 As Object = Nothing, Optional ByVal Arg7 As Object = Nothing, Optional ByVal Arg8 As Object = Nothing, Optional ByVal Arg9 As Object = Nothing, Optional ByVal Arg10 As Object = Nothing, Optional ByVal Arg11 As Object = Nothing, Optional ByVal Arg12 As Object = Nothing, Optional ByVal Arg13 As Object = Nothing, Optional ByVal Arg14 As Object = Nothing, Optional ByVal Arg15 As Object = Nothing, Optional ByVal Arg16 As Object = Nothing, Optional ByVal Arg17 As Object = Nothing, Optional ByVal Arg18 As Object = Nothing, Optional ByVal Arg19 As Object = Nothing, Optional ByVal Arg20 As Object = Nothing, Optional ByVal Arg21 As Object = Nothing, Optional ByVal Arg22 As Object = Nothing, Optional ByVal Arg23 As Object = Nothing, Optional ByVal Arg24 As Object = Nothing, Optional ByVal Arg25 As Object = Nothing, Optional ByVal Arg26 As Object = Nothing, Optional ByVal Arg27 As Object = Nothing, Optional ByVal Arg28 As Object = Nothing, Optional ByVal Arg29 As Object = Nothing, Optional ByVal Arg30 As Object = Nothing) As Boolean

End Interface

Public Interface IDialogs
    Inherits IExcelObject


    ReadOnly Property Count() As Integer


    Default ReadOnly Property Item(ByVal index As xlBuiltInDialog) As IDialog


End Interface
