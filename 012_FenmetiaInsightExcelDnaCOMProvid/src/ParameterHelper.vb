' Prepares an argument for a COM call: Nothing becomes Missing.Value (an omitted argument), an
' IRange becomes its native object, and other values pass unchanged.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports Fenmetia.Insight.Interfaces.Excel

Friend Class ParameterHelper
    Friend Shared Function Resolve(obj As Object) As Object
        If obj Is Nothing Then
            Return System.Reflection.Missing.Value
        ElseIf TypeOf (obj) Is IRange Then
            Return DirectCast(obj, IRange).NativeObject
        Else
            Return obj
        End If
    End Function
End Class
