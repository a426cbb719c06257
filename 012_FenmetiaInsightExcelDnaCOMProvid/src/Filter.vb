' Wraps one column filter as read-only values. Each getter reads the host property late bound. If
' the host raises an ExternalException, which covers COM errors, the getter returns a default
' instead: 0, Nothing, False or 0. Exceptions of other types still propagate.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Runtime.InteropServices

Public Class Filter
    Inherits ExcelObject
    Implements IFilter

    Public Sub New(COMFilter As Object, parent As ExcelObject)
        MyBase.New(COMFilter, parent)
    End Sub

    Public ReadOnly Property Count As Long Implements IFilter.Count
        Get
            Try
                Return COMObject.Count
            Catch exc As ExternalException
                ' A caller cannot tell a failed read from a real count of zero.
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property Criteria1 As Object Implements IFilter.Criteria1
        Get
            Try
                Return COMObject.Criteria1
            Catch exc As ExternalException
                ' Nothing here also hides the failure, so a caller must treat Nothing as either no
                ' value or a failed read; Criteria2 behaves the same.
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Criteria2 As Object Implements IFilter.Criteria2
        Get
            Try
                Return COMObject.Criteria2
            Catch exc As ExternalException
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property [On] As Boolean Implements IFilter.On
        Get
            Try
                Return COMObject.[On]
            Catch exc As ExternalException
                ' A failed read returns False, the same value as a filter that is off.
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property [Operator] As XlAutoFilterOperator Implements IFilter.Operator
        Get
            Try
                Return COMObject.[Operator]
            Catch exc As ExternalException
                Return 0
            End Try
        End Get
    End Property
End Class
