''' <summary>
''' Pairs an integer parameter key with an integer value; the constructor's paramNum argument fills
''' ParamValue.
''' </summary>
Public Class MParamNum
    Public Property ParamKey As Integer
    Public Property ParamValue As Integer
    Sub New()

    End Sub
    Sub New(paramKey As Integer, paramNum As Integer)
        Me.ParamKey = paramKey
        Me.ParamValue = paramNum
    End Sub
End Class
