' Wraps an Excel pivot field COM object behind IPivotField, forwarding each property read, write
' and method call to the object handed to the constructor. Range-valued members come back wrapped
' as Range children through GetChildObject rather than as raw COM objects, so callers stay on the
' interface types. Only two members add logic of their own: Subtotals checks its index locally
' before touching COM, and the Orientation setter absorbs COM failures.
Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Excel

Public Class PivotField
    Inherits ExcelObject
    Implements IPivotField

    Private index As Integer = -1

    Public Sub New(COMPivotField As Object, parent As ExcelObject)
        MyBase.New(COMPivotField, parent)
    End Sub

    Public Property Calculation As xlPivotFieldCalculation Implements IPivotField.Calculation
        Get
            Return COMObject.Calculation
        End Get
        Set(value As xlPivotFieldCalculation)
            COMObject.Calculation = value
        End Set
    End Property
    Public ReadOnly Property Caption As String Implements IPivotField.Caption
        Get
            Return COMObject.Caption
        End Get
    End Property
    ''' <summary>
    ''' The COM range is wrapped as this library's Range via GetChildObject, so callers receive an
    ''' IRange rather than a raw COM reference; LabelRange does the same.
    ''' </summary>
    Public ReadOnly Property DataRange As IRange Implements IPivotField.DataRange
        Get
            Return GetChildObject(Of Range)(COMObject.DataRange)
        End Get
    End Property
    Public ReadOnly Property DataType As xlPivotFieldDataType Implements IPivotField.DataType
        Get
            Return COMObject.DataType
        End Get
    End Property
    ''' <summary>
    ''' The order and field arguments go to COM as given. Both optional arguments pass through
    ''' MissingHelper.Resolve first, so an omitted Nothing is dealt with there rather than sent raw.
    ''' </summary>
    Public Sub AutoSort(order As xlSortOrder, field As String, Optional pivotLine As Object = Nothing, Optional customSubtotal As Object = Nothing) Implements IPivotField.AutoSort
        COMObject.AutoSort(order, field, MissingHelper.Resolve(pivotLine), MissingHelper.Resolve(customSubtotal))
    End Sub

    Public Sub Delete() Implements IPivotField.Delete
        COMObject.Delete()
    End Sub
    ''' <summary>
    ''' Bounds are inclusive on both ends. With min 1 and max 12, the values 1 and 12 pass, while 0
    ''' or 13 throw ArgumentOutOfRangeException naming paramName.
    ''' </summary>
    Private Sub ThrowIfOutOfRange(value As Integer, min As Integer, max As Integer, paramName As String)
        If value < min OrElse value > max Then
            Throw New ArgumentOutOfRangeException(paramName)
        End If
    End Sub
    Public ReadOnly Property IsCalculated As Boolean Implements IPivotField.IsCalculated
        Get
            Return COMObject.IsCalculated
        End Get
    End Property
    Public Property [Function] As XlConsolidationFunction Implements IPivotField.Function
        Get
            Return COMObject.Function
        End Get
        Set(value As XlConsolidationFunction)
            COMObject.Function = value
        End Set
    End Property
    Public Property Formula As String Implements IPivotField.Formula
        Get
            Return COMObject.Formula
        End Get
        Set(value As String)
            COMObject.Formula = value
        End Set
    End Property
    Public ReadOnly Property LabelRange As IRange Implements IPivotField.LabelRange
        Get
            Return GetChildObject(Of Range)(COMObject.LabelRange)
        End Get
    End Property
    Public Property Name As String Implements IPivotField.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property
    Public Property LayoutForm As XLLayoutForm Implements IPivotField.LayoutForm
        Get
            Return COMObject.LayoutForm
        End Get
        Set(value As XLLayoutForm)
            COMObject.LayoutForm = value
        End Set
    End Property
    Public Property NumberFormat As String Implements IPivotField.NumberFormat
        Get
            Return COMObject.NumberFormat
        End Get
        Set(value As String)
            COMObject.NumberFormat = value
        End Set
    End Property
    Public Property Orientation As XlPivotFieldOrientation Implements IPivotField.Orientation
        Get
            Return COMObject.Orientation
        End Get
        Set(value As XlPivotFieldOrientation)
            ' Only COMException is caught, so any other exception still propagates, and the getter
            ' has no such guard. Because the failure is swallowed, a caller can tell whether the
            ' assignment took effect only by reading Orientation back.
            Try
                COMObject.Orientation = value
            Catch ex As COMException
                ' This property is not supported with this type of data source.
            End Try
        End Set
    End Property
    Public Property Position As Integer Implements IPivotField.Position
        Get
            Return COMObject.Position
        End Get
        Set(value As Integer)
            COMObject.Position = value
        End Set
    End Property
    Public ReadOnly Property SourceName As String Implements IPivotField.SourceName
        Get
            Return COMObject.SourceName
        End Get
    End Property
    ''' <summary>
    ''' The getter and setter both check the index against 1 to 12 before the COM call, so a bad
    ''' index fails as ArgumentOutOfRangeException instead of a COM error. Unlike PivotTables.Item,
    ''' the index goes to COM unchanged, so it is one-based: Subtotals(1) reads COM slot 1.
    ''' </summary>
    Public Property Subtotals(index As Integer) As Boolean Implements IPivotField.Subtotals
        Get
            ThrowIfOutOfRange(index, 1, 12, NameOf(index))
            Return COMObject.Subtotals(index)
        End Get
        Set(value As Boolean)
            ThrowIfOutOfRange(index, 1, 12, NameOf(index))
            COMObject.Subtotals(index) = value
        End Set
    End Property
    Public Property SubtotalName As String Implements IPivotField.SubtotalName
        Get
            Return COMObject.SubtotalName
        End Get
        Set(value As String)
            COMObject.SubtotalName = value
        End Set
    End Property
    Public Property ShowDetail As Boolean Implements IPivotField.ShowDetail
        Get
            Return COMObject.ShowDetail
        End Get
        Set(value As Boolean)
            COMObject.ShowDetail = value
        End Set
    End Property
End Class
