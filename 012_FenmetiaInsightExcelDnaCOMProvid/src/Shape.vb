''' <summary>
''' Exposes one drawing-layer shape of a sheet through the IShape interface, forwarding each
''' property and command straight to the wrapped COM shape. Sub-objects such as the chart, fill,
''' glow, line and both text frames are fetched from COM and returned through GetChildObject with
''' this shape as parent. Plain values and commands pass through unchanged.
''' </summary>
Public Class Shape
    Inherits ExcelObject
    Implements Interfaces.Excel.IShape

    Public Sub New(COMshape As Object, parent As ExcelObject)
        MyBase.New(COMshape, parent)
    End Sub

    Public ReadOnly Property Chart As Interfaces.Excel.IChart Implements Interfaces.Excel.IShape.Chart
        Get
            ' Excel fails when a shape that holds no chart is asked for its chart, so HasChart is
            ' the way to test first.
            Return Me.GetChildObject(Of Chart)(COMObject.Chart)
        End Get
    End Property

    Public ReadOnly Property Fill As Interfaces.Excel.IFillFormat Implements Interfaces.Excel.IShape.Fill
        Get
            Return Me.GetChildObject(Of FillFormat)(COMObject.Fill)
        End Get
    End Property

    Public ReadOnly Property ID As Integer Implements Interfaces.Excel.IShape.ID
        Get
            Return COMObject.ID
        End Get
    End Property

    Public ReadOnly Property Glow As Interfaces.Excel.IGlowFormat Implements Interfaces.Excel.IShape.Glow
        Get
            Return Me.GetChildObject(Of GlowFormat)(COMObject.Glow)
        End Get
    End Property

    Public ReadOnly Property HasChart As Interfaces.Excel.msoTriState Implements Interfaces.Excel.IShape.HasChart
        Get
            Dim hasChartResult As Boolean
            ' Any exception from reading HasChart is treated as meaning no chart, instead of
            ' reaching the caller.
            Try
                hasChartResult = COMObject.HasChart
            Catch ex As Exception
                hasChartResult = False
            End Try
            ' VB's numeric conversion turns the Boolean into the tri-state result, so True becomes
            ' -1 and False becomes 0.
            Return hasChartResult
        End Get
    End Property

    Public Property Left As Integer Implements Interfaces.Excel.IShape.Left
        Get
            ' Excel reports positions in points as fractional numbers, and returning Integer
            ' rounds them to even, so 10.5 reads as 10 and 11.5 as 12. The same rounding applies
            ' to Top, Height and Width.
            Return COMObject.Left
        End Get
        Set(value As Integer)
            COMObject.Left = value
        End Set
    End Property

    Public ReadOnly Property Line As Interfaces.Excel.ILineFormat Implements Interfaces.Excel.IShape.Line
        Get
            Return Me.GetChildObject(Of LineFormat)(COMObject.Line)
        End Get
    End Property

    Public Property Name As String Implements Interfaces.Excel.IShape.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property

    Public Property OnAction As String Implements Interfaces.Excel.IShape.OnAction
        Get
            ' OnAction holds the name of the macro that Excel runs when the shape is clicked.
            Return COMObject.OnAction
        End Get
        Set(value As String)
            COMObject.OnAction = value
        End Set
    End Property

    Public ReadOnly Property TextFrame As Interfaces.Excel.ITextFrame Implements Interfaces.Excel.IShape.TextFrame
        Get
            Return Me.GetChildObject(Of TextFrame)(COMObject.TextFrame)
        End Get
    End Property

    Public ReadOnly Property TextFrame2 As Interfaces.Excel.ITextFrame2 Implements Interfaces.Excel.IShape.TextFrame2
        Get
            Return Me.GetChildObject(Of TextFrame2)(COMObject.TextFrame2)
        End Get
    End Property

    Public Property Top As Integer Implements Interfaces.Excel.IShape.Top
        Get
            Return COMObject.Top
        End Get
        Set(value As Integer)
            COMObject.Top = value
        End Set
    End Property

    Public ReadOnly Property Type As Interfaces.Excel.msoShapeType Implements Interfaces.Excel.IShape.Type
        Get
            Return COMObject.Type
        End Get
    End Property

    Public Property Height As Integer Implements Interfaces.Excel.IShape.Height
        Get
            Return COMObject.Height
        End Get
        Set(value As Integer)
            COMObject.Height = value
        End Set
    End Property

    Public Property Width As Integer Implements Interfaces.Excel.IShape.Width
        Get
            Return COMObject.Width
        End Get
        Set(value As Integer)
            COMObject.Width = value
        End Set
    End Property

    Public Property Visible As Interfaces.Excel.msoTriState Implements Interfaces.Excel.IShape.Visible
        Get
            ' The tri-state value passes through as its underlying number in both directions, with
            ' no check against the enum's defined members.
            Return COMObject.Visible
        End Get
        Set(value As Interfaces.Excel.msoTriState)
            COMObject.Visible = value
        End Set
    End Property

    Public Sub Cut() Implements Interfaces.Excel.IShape.Cut
        COMObject.Cut()
    End Sub

    Public Sub Delete() Implements Interfaces.Excel.IShape.Delete
        COMObject.Delete()
    End Sub

    Public Sub [Select]() Implements Interfaces.Excel.IShape.Select
        COMObject.Select()
    End Sub

    Public Sub ZOrder(ZOrderCmd As Interfaces.Excel.MsoZOrderCmd) Implements Interfaces.Excel.IShape.ZOrder
        ' The command value is forwarded unchanged, so its numbers must match what Excel expects
        ' for ZOrder.
        COMObject.ZOrder(ZOrderCmd)
    End Sub
End Class
