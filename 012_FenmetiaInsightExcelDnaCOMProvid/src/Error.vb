' Supplies cell error values as fixed constants taken from ExcelConstants. Unlike the other
' wrappers it holds no COM object and no parent, so its values never depend on a workbook or host
' instance.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class [Error]
    Implements IError

    Public ReadOnly Property Div0 As Object Implements IError.Div0
        Get
            Return ExcelConstants.xlErrDiv0
        End Get
    End Property

    Public ReadOnly Property NA As Object Implements IError.NA
        Get
            Return ExcelConstants.xlErrNA
        End Get
    End Property

    Public ReadOnly Property [Null] As Object Implements IError.Null
        Get
            Return ExcelConstants.xlErrNull
        End Get
    End Property

    Public ReadOnly Property Value As Object Implements IError.Value
        Get
            Return ExcelConstants.xlErrValue
        End Get
    End Property
End Class
