' Wraps error bars. Border returns the host border wrapped through GetChildObject. EndStyle reads
' or writes the end-cap style through late-bound calls that convert between the enum and the host
' value.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ErrorBars
    Inherits ExcelObject
    Implements IErrorBars

    Public Sub New(COMErrorBars As Object, parent As ExcelObject)
        MyBase.New(COMErrorBars, parent)
    End Sub

    Public ReadOnly Property Border As IBorder Implements IErrorBars.Border
        Get
            Return GetChildObject(Of Border)(COMObject.Border)
        End Get
    End Property

    Public Property EndStyle As xlEndStyleCap Implements IErrorBars.EndStyle
        Get
            Return COMObject.EndStyle
        End Get
        Set(value As xlEndStyleCap)
            COMObject.EndStyle = value
        End Set
    End Property
End Class
