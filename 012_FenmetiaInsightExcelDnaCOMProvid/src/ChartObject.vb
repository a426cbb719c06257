' Wraps a late-bound Excel chart-object COM instance behind IChartObject and forwards each
' property and method straight to the held COMObject. Position, size, Name and Placement read and
' write the native values directly. Chart, TopLeftCell and BottomRightCell pass their results to
' GetChildObject, so callers get Chart and Range wrappers rather than raw COM references. The
' constructor hands the COM instance and the owning wrapper to ExcelObject, which supplies
' COMObject and GetChildObject.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Public Class ChartObject : Inherits ExcelObject : Implements IChartObject

    Public Sub New(COMChartObject As Object, parent As ExcelObject)
        MyBase.New(COMChartObject, parent)
    End Sub

    ''' <summary>
    ''' The corner cells come back as Range wrappers built through GetChildObject. TopLeftCell below
    ''' works the same way.
    ''' </summary>
    Public ReadOnly Property BottomRightCell As Interfaces.Excel.IRange Implements Interfaces.Excel.IChartObject.BottomRightCell
        Get
            Return GetChildObject(Of Range)(COMObject.BottomRightCell)
        End Get
    End Property

    Public ReadOnly Property Chart As Interfaces.Excel.IChart Implements Interfaces.Excel.IChartObject.Chart
        Get
            Return GetChildObject(Of Chart)(COMObject.Chart)
        End Get
    End Property

    Public Sub Cut() Implements Interfaces.Excel.IChartObject.Cut

        COMObject.Cut()
    End Sub

    Public Sub Delete() Implements Interfaces.Excel.IChartObject.Delete

        COMObject.Delete()
    End Sub

    Public Property Height As Double Implements Interfaces.Excel.IChartObject.Height
        Get
            Return COMObject.Height
        End Get
        Set(value As Double)
            COMObject.Height = value
        End Set
    End Property

    Public Property Left As Double Implements Interfaces.Excel.IChartObject.Left
        Get
            Return COMObject.Left
        End Get
        Set(value As Double)
            COMObject.Left = value
        End Set
    End Property

    Public Property Name As String Implements Interfaces.Excel.IChartObject.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            ' Late-bound member names are matched without regard to case, so the lowercase name
            ' reaches the same Name property that the getter reads.
            COMObject.name = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Chart and the corner cells, the parent is returned as the raw COM object and is not
    ''' wrapped.
    ''' </summary>
    Public ReadOnly Property Parent As Object Implements Interfaces.Excel.IChartObject.Parent
        Get
            Return COMObject.Parent
        End Get
    End Property

    ''' <summary>
    ''' The enum value goes to COM as it is. The getter converts the number Excel returns back to
    ''' xlPlacement.
    ''' </summary>
    Public Property Placement As xlPlacement Implements Interfaces.Excel.IChartObject.Placement
        Get
            Return COMObject.Placement
        End Get
        Set(value As xlPlacement)
            COMObject.Placement = value
        End Set
    End Property

    Public Sub [Select]() Implements Interfaces.Excel.IChartObject.Select

        COMObject.Select()
    End Sub

    Public Property Top As Double Implements Interfaces.Excel.IChartObject.Top
        Get
            Return COMObject.Top
        End Get
        Set(value As Double)
            COMObject.Top = value
        End Set
    End Property

    Public ReadOnly Property TopLeftCell As Interfaces.Excel.IRange Implements Interfaces.Excel.IChartObject.TopLeftCell
        Get
            Return GetChildObject(Of Range)(COMObject.TopLeftCell)
        End Get
    End Property

    Public Property Width As Double Implements Interfaces.Excel.IChartObject.Width
        Get
            Return COMObject.Width
        End Get
        Set(value As Double)
            COMObject.Width = value
        End Set
    End Property

End Class
