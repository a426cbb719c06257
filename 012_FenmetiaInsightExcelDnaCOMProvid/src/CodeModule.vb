' Wraps a code-module COM object and exposes only its line count. It can be built with or without
' a parent wrapper, and both constructors hand off to ExcelObject.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Public Class CodeModule : Inherits ExcelObject : Implements ICodeModule

    Public Sub New(COMObject As Object)
        MyBase.New(COMObject)
    End Sub

    Public Sub New(COMObject As Object, parent As ExcelObject)
        MyBase.New(COMObject, parent)
    End Sub

    ''' <summary>
    ''' The number of lines of code.
    ''' </summary>
    Public ReadOnly Property CountOfLines As Long Implements ICodeModule.CountOfLines
        Get
            Return COMObject.CountOfLines
        End Get
    End Property

End Class
