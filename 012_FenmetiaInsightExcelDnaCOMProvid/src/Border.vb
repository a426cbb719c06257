''' <summary>
''' Wraps an Excel border COM object behind IBorder, passing ColorIndex, LineStyle and Weight reads
''' and writes straight to the wrapped object with no caching or validation. The two enum properties
''' depend on xlLineStyle and xlBorderWeight holding the same numeric values as Excel's constants,
''' since the numbers cross the COM boundary unchanged. The constructor hands both the COM border
''' and its parent wrapper to ExcelObject.
''' </summary>
Public Class Border
    Inherits ExcelObject
    Implements Fenmetia.Insight.Interfaces.Excel.IBorder

    Sub New(COMBorder As Object, parent As ExcelObject)
        MyBase.New(COMBorder, parent)
    End Sub
    Public Property ColorIndex As Integer Implements Fenmetia.Insight.Interfaces.Excel.IBorder.ColorIndex
        Get
            Return COMObject.ColorIndex
        End Get
        Set(value As Integer)
            COMObject.ColorIndex = value
        End Set
    End Property

    Public Property LineStyle As Fenmetia.Insight.Interfaces.Excel.xlLineStyle Implements Fenmetia.Insight.Interfaces.Excel.IBorder.LineStyle
        Get
            Return COMObject.LineStyle
        End Get
        Set(value As Fenmetia.Insight.Interfaces.Excel.xlLineStyle)
            COMObject.LineStyle = value
        End Set
    End Property

    Public Property Weight As Fenmetia.Insight.Interfaces.Excel.xlBorderWeight Implements Fenmetia.Insight.Interfaces.Excel.IBorder.Weight
        Get
            Return COMObject.Weight
        End Get
        Set(value As Fenmetia.Insight.Interfaces.Excel.xlBorderWeight)
            COMObject.Weight = value
        End Set
    End Property
End Class
