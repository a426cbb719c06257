' Wraps an Excel pivot table COM object behind IPivotTable, forwarding properties and methods to
' it. Returned fields, field collections, ranges, caches, calculated fields and slicers are
' wrapped as child objects through GetChildObject. Field and cache arguments arrive as interface
' types and must be unwrapped back to their COM objects before Excel sees them. That is why
' AddDataField and ChangePivotCache type-check their arguments and throw ArgumentException on a
' mismatch. Slicers is the only getter here that checks for a missing COM result before wrapping.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class PivotTable
    Inherits ExcelObject
    Implements IPivotTable

    ''' <summary>
    ''' Builds a wrapper with no parent by delegating to the two-argument constructor with Nothing.
    ''' MyClass makes sure this class's own constructor is the one chained.
    ''' </summary>
    Public Sub New(COMPivotTable As Object)
        MyClass.New(COMPivotTable, Nothing)
    End Sub
    Public Sub New(COMPivotTable As Object, parent As ExcelObject)
        MyBase.New(COMPivotTable, parent)
    End Sub

    ''' <summary>
    ''' This is called as a COM method rather than read as a property, and the result becomes a
    ''' CalculatedFields wrapper. PivotCache and PivotFields follow the same pattern.
    ''' </summary>
    Public Function CalculatedFields() As ICalculatedFields Implements IPivotTable.CalculatedFields
        Return GetChildObject(Of CalculatedFields)(COMObject.CalculatedFields())
    End Function
    ''' <summary>
    ''' The row, column, data, hidden and visible field lists all come back as the same PivotFields
    ''' wrapper type. They differ only in which COM property supplies the collection.
    ''' </summary>
    Public ReadOnly Property ColumnFields As IPivotFields Implements IPivotTable.ColumnFields
        Get
            Return GetChildObject(Of PivotFields)(COMObject.ColumnFields)
        End Get
    End Property
    Public ReadOnly Property DataFields As IPivotFields Implements IPivotTable.DataFields
        Get
            Return GetChildObject(Of PivotFields)(COMObject.DataFields)
        End Get
    End Property
    Public Property EnableFieldList As Boolean Implements IPivotTable.EnableFieldList
        Get
            Return COMObject.EnableFieldList
        End Get
        Set(value As Boolean)
            COMObject.EnableFieldList = value
        End Set
    End Property
    Public ReadOnly Property HiddenFields As IPivotFields Implements IPivotTable.HiddenFields
        Get
            Return GetChildObject(Of PivotFields)(COMObject.HiddenFields)
        End Get
    End Property
    Public Property ManualUpdate As Boolean Implements IPivotTable.ManualUpdate
        Get
            Return COMObject.ManualUpdate
        End Get
        Set(value As Boolean)
            COMObject.ManualUpdate = value
        End Set
    End Property

    Public Property Name As String Implements IPivotTable.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property
    Public Function PivotCache() As IPivotCache Implements IPivotTable.PivotCache
        Return GetChildObject(Of PivotCache)(COMObject.PivotCache())
    End Function
    Public Function PivotFields() As IPivotFields Implements IPivotTable.PivotFields
        Return GetChildObject(Of PivotFields)(COMObject.PivotFields())
    End Function
    Public Property Tag As String Implements IPivotTable.Tag
        Get
            Return COMObject.Tag
        End Get
        Set(value As String)
            COMObject.Tag = value
        End Set
    End Property
    Public Sub RepeatAllLabels(repeat As XLPivotFieldRepeatLabels) Implements IPivotTable.RepeatAllLabels
        COMObject.RepeatAllLabels(repeat)
    End Sub
    Public ReadOnly Property RowFields As IPivotFields Implements IPivotTable.RowFields
        Get
            Return GetChildObject(Of PivotFields)(COMObject.RowFields)
        End Get
    End Property
    Public Property SaveData As Boolean Implements IPivotTable.SaveData
        Get
            Return COMObject.SaveData
        End Get
        Set(value As Boolean)
            COMObject.SaveData = value
        End Set
    End Property
    Public Property ShowDrillIndicators As Boolean Implements IPivotTable.ShowDrillIndicators
        Get
            Return COMObject.ShowDrillIndicators
        End Get
        Set(value As Boolean)
            COMObject.ShowDrillIndicators = value
        End Set
    End Property
    Public Property ShowTableStyleRowHeaders As Boolean Implements IPivotTable.ShowTableStyleRowHeaders
        Get
            Return COMObject.ShowTableStyleRowHeaders
        End Get
        Set(value As Boolean)
            COMObject.ShowTableStyleRowHeaders = value
        End Set
    End Property

    ''' <summary>
    ''' In the Excel object model, TableRange1 covers the table without its page fields, while
    ''' TableRange2 includes them. Both are wrapped as Range.
    ''' </summary>
    Public ReadOnly Property TableRange1 As IRange Implements IPivotTable.TableRange1
        Get
            Return GetChildObject(Of Range)(COMObject.TableRange1)
        End Get
    End Property
    Public ReadOnly Property TableRange2 As IRange Implements IPivotTable.TableRange2
        Get
            Return GetChildObject(Of Range)(COMObject.TableRange2)
        End Get
    End Property
    ''' <summary>
    ''' The field must be this library's PivotField, because its COMObject is what COM needs.
    ''' Anything else, including Nothing, fails TryCast and raises ArgumentException. A non-Nothing
    ''' caption throws NotImplementedException, so at the call below caption is always Nothing and
    ''' only that case reaches MissingHelper.Resolve. The function argument defaults to xlUnknown
    ''' and goes to COM unchanged. Although the return type is Object, the result is a PivotField
    ''' wrapper.
    ''' </summary>
    Public Function AddDataField(field As IPivotField, Optional caption As String = Nothing, Optional [function] As XlConsolidationFunction = XlConsolidationFunction.xlUnknown) As Object Implements IPivotTable.AddDataField
        Dim comField = TryCast(field, PivotField)
        If comField Is Nothing Then
            Throw New ArgumentException("Field parameter missing or not of type COM PivotField", NameOf(field))
        End If
        If caption IsNot Nothing Then
            Throw New NotImplementedException
        End If
        Return GetChildObject(Of PivotField)(COMObject.AddDataField(comField.COMObject, MissingHelper.Resolve(caption), [function]))
    End Function
    Public ReadOnly Property VisibleFields As IPivotFields Implements IPivotTable.VisibleFields
        Get
            Return GetChildObject(Of PivotFields)(COMObject.VisibleFields)
        End Get
    End Property
    ''' <summary>
    ''' Any ExcelObject is accepted, not only a PivotCache wrapper, because only its COMObject is
    ''' forwarded. Nothing, or an IPivotCache that is not an ExcelObject, raises ArgumentException
    ''' before COM is called.
    ''' </summary>
    Public Sub ChangePivotCache(PivotCache As IPivotCache) Implements IPivotTable.ChangePivotCache
        Dim cachePivotCache = TryCast(PivotCache, ExcelObject)
        If cachePivotCache IsNot Nothing Then
            COMObject.ChangePivotCache(cachePivotCache.COMObject)
        Else
            Throw New ArgumentException("PivotCache must be of type ExcelObject")
        End If
    End Sub
    Public Property CacheIndex As Integer Implements IPivotTable.CacheIndex
        Get
            Return COMObject.CacheIndex
        End Get
        Set(value As Integer)
            COMObject.CacheIndex = value
        End Set
    End Property
    Public Property HasAutoFormat As Boolean Implements IPivotTable.HasAutoFormat
        Get
            Return COMObject.HasAutoFormat
        End Get
        Set(value As Boolean)
            COMObject.HasAutoFormat = value
        End Set
    End Property
    Public ReadOnly Property Slicers As ISlicers Implements IPivotTable.Slicers
        Get
            Dim comSlicers = COMObject.Slicers
            ' A Nothing from COM is returned as Nothing instead of being wrapped, so callers must
            ' check for it.
            Return If(comSlicers Is Nothing, Nothing, GetChildObject(Of Slicers)(comSlicers))
        End Get
    End Property
    Public Sub RowAxisLayout(rowLayout As XLRowLayoutType) Implements IPivotTable.RowAxisLayout
        COMObject.RowAxisLayout(rowLayout)
    End Sub
End Class
