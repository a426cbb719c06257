' Wraps late-bound Excel COM objects behind the interfaces of Fenmetia.Insight.Interfaces.Excel.
' The wrapped objects cover chart gridlines, hyperlinks, cell interiors, legends, line formats,
' tables (list objects) and multi-threaded calculation settings. Each wrapper hands its COM object
' and parent wrapper to the ExcelObject base, then forwards property reads and writes to COMObject
' through late binding. Child COM objects returned by Excel go through GetChildObject with the
' matching wrapper type. Wrapper arguments are turned back into native objects before they are
' passed to COM. The collection classes give zero-based Item access over Excel's one-based
' indexing and build an IndexEnumerator over themselves for For Each.
Imports ADODB
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Gridlines : Inherits ExcelObject : Implements IGridlines
    Public Sub New(COMGridlines As Object, parent As ExcelObject)
        MyBase.New(COMGridlines, parent)
    End Sub

    Public ReadOnly Property Border As IBorder Implements IGridlines.Border
        Get
            ' The Border returned by COM goes through GetChildObject with the Border wrapper type
            ' and is exposed only as IBorder.
            Return GetChildObject(Of Border)(COMObject.Border)
        End Get
    End Property

    Public ReadOnly Property Format As IChartFormat Implements IGridlines.Format
        Get
            Return GetChildObject(Of ChartFormat)(COMObject.Format)
        End Get
    End Property
End Class

Public Class Hyperlinks : Inherits ExcelObject : Implements IHyperlinks
    Public Sub New(COMHyperlinks As Object, parent As ExcelObject)
        MyBase.New(COMHyperlinks, parent)
    End Sub

    ''' <summary>
    ''' Only a range anchor creates a hyperlink. The other three optional arguments are passed to
    ''' COM positionally after Address.
    ''' </summary>
    Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing) As IHyperlink Implements IHyperlinks.Add
        Dim retVal As IHyperlink
        If TypeOf Anchor Is IRange Then
            ' The IRange wrapper is unwrapped to its NativeObject, because the COM Add call needs
            ' Excel's own Range. Each optional argument is run through MissingHelper.Resolve
            ' before the late-bound call.
            retVal = GetChildObject(Of Hyperlink)(COMObject.Add(DirectCast(Anchor, IRange).NativeObject, Address, MissingHelper.Resolve(SubAddress), MissingHelper.Resolve(ScreenTip), MissingHelper.Resolve(TextToDisplay)))
        ElseIf TypeOf Anchor Is IShape Then
            Throw New NotImplementedException
        Else
            ' An anchor that is neither an IRange nor an IShape, including Nothing, makes no COM
            ' call and yields Nothing rather than an exception.
            retVal = Nothing
        End If
        Return retVal
    End Function

    Public ReadOnly Property Count As Integer Implements IHyperlinks.Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public Sub [Delete]() Implements IHyperlinks.Delete
        COMObject.Delete()
    End Sub

    ''' <summary>
    ''' The non-generic enumerator delegates to the generic one, so both enumeration styles share
    ''' the same IndexEnumerator.
    ''' </summary>
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IHyperlink) Implements IEnumerable(Of IHyperlink).GetEnumerator
        Return New IndexEnumerator(Of IHyperlink)(Me)
    End Function

End Class

Public Class Hyperlink : Inherits ExcelObject : Implements IHyperlink
    Public Sub New(COMHyperlink As Object, parent As ExcelObject)
        MyBase.New(COMHyperlink, parent)
    End Sub

    Public Property Name As String Implements IHyperlink.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property
End Class


Public Class Interior : Inherits ExcelObject : Implements IInterior
    Public Sub New(COMInterior As Object, parent As ExcelObject)
        MyBase.New(COMInterior, parent)
    End Sub

    Public Property Color As Integer Implements IInterior.Color
        Get
            Return COMObject.Color
        End Get
        Set(value As Integer)
            ' The value is assigned through late binding, so Excel receives the Integer as given.
            ' The wrapper adds no range check.
            COMObject.Color = value
        End Set
    End Property

    Public Property ColorIndex As Integer Implements IInterior.ColorIndex
        Get
            Return COMObject.ColorIndex
        End Get
        Set(value As Integer)
            COMObject.ColorIndex = value
        End Set
    End Property

    Public Property Pattern As xlPattern Implements IInterior.Pattern
        Get
            Return COMObject.Pattern
        End Get
        Set(value As xlPattern)
            COMObject.Pattern = value
        End Set
    End Property
End Class

''' <summary>
''' Also implements IIndexEnumerable so that IndexEnumerator, built from Me, can walk the entries
''' through Count and Item.
''' </summary>
Public Class LegendEntries : Inherits ExcelObject : Implements ILegendEntries, IIndexEnumerable(Of ILegendEntry)
    Public Sub New(COMlegendEntries As Object, parent As ExcelObject)
        MyBase.New(COMlegendEntries, parent)
    End Sub

    ''' <summary>
    ''' One property serves both interfaces, so the count that IndexEnumerator reads is Excel's live
    ''' count.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements ILegendEntries.Count, IIndexEnumerable(Of ILegendEntry).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As ILegendEntry Implements ILegendEntries.Item, IIndexEnumerable(Of ILegendEntry).Item
        Get
            ' Callers use zero-based indices while Excel's collection is one-based. Index 0
            ' therefore requests COM Item(1), and index Count-1 requests the last entry.
            Return GetChildObject(Of LegendEntry)(COMObject.Item(index + 1))
        End Get
    End Property

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of ILegendEntry) Implements IEnumerable(Of ILegendEntry).GetEnumerator
        Return New IndexEnumerator(Of ILegendEntry)(Me)
    End Function
End Class

Public Class LegendEntry : Inherits ExcelObject : Implements ILegendEntry
    Public Sub New(COMlegendEntry As Object, parent As ExcelObject)
        MyBase.New(COMlegendEntry, parent)
    End Sub

    Public Sub [Delete]() Implements ILegendEntry.Delete
        COMObject.Delete()
    End Sub

End Class

Public Class Legend : Inherits ExcelObject : Implements ILegend
    Public Sub New(COMlegend As Object, parent As ExcelObject)
        MyBase.New(COMlegend, parent)
    End Sub

    Public Sub [Delete]() Implements ILegend.Delete
        COMObject.Delete()
    End Sub

    Public Property Position As xlLegendPosition Implements ILegend.Position
        Get
            Return COMObject.Position
        End Get
        Set(value As xlLegendPosition)
            COMObject.Position = value
        End Set
    End Property

    ''' <summary>
    ''' Overloads mirror Excel's LegendEntries, which can be called with no argument to get the
    ''' whole collection.
    ''' </summary>
    Public Overloads Function LegendEntries() As ILegendEntries Implements ILegend.LegendEntries
        Return GetChildObject(Of LegendEntries)(COMObject.LegendEntries)
    End Function

    ''' <summary>
    ''' With an argument, the index is passed straight to the COM LegendEntries call and the single
    ''' entry comes back as a LegendEntry wrapper.
    ''' </summary>
    Public Overloads Function LegendEntries(index As Integer) As ILegendEntry Implements ILegend.LegendEntries
        Return GetChildObject(Of LegendEntry)(COMObject.LegendEntries(index))
    End Function
End Class

Public Class LineFormat : Inherits ExcelObject : Implements ILineFormat
    Public Sub New(COMLineFormat As Object, parent As ExcelObject)
        MyBase.New(COMLineFormat, parent)
    End Sub

    Public Property ForeColor As IColorFormat Implements ILineFormat.ForeColor
        Get
            Return GetChildObject(Of ColorFormat)(COMObject.ForeColor)
        End Get
        Set(value As IColorFormat)
            ' The value is cast to ExcelObject so that its underlying COM object, not the wrapper,
            ' is assigned. An IColorFormat that does not derive from ExcelObject raises
            ' InvalidCastException here.
            COMObject.ForeColor = DirectCast(value, ExcelObject).COMObject
        End Set
    End Property

    Public Property Transparency As Double Implements ILineFormat.Transparency
        Get
            Return COMObject.Transparency
        End Get
        Set(value As Double)
            COMObject.Transparency = value
        End Set
    End Property

    Public Property Weight As Double Implements ILineFormat.Weight
        Get
            Return COMObject.Weight
        End Get
        Set(value As Double)
            COMObject.Weight = value
        End Set
    End Property
End Class

''' <summary>
''' Exposes a worksheet's tables both by zero-based position and by name. It also implements
''' IIndexEnumerable for enumeration.
''' </summary>
Public Class ListObjects : Inherits ExcelObject : Implements IListObjects, IIndexEnumerable(Of IListObject)
    Public Sub New(COMListObjects As Object, parent As ExcelObject)
        MyBase.New(COMListObjects, parent)
    End Sub

    ''' <summary>
    ''' Source may be an IRange wrapper or any other value. TableStyleName is passed to COM as the
    ''' fourth positional argument, followed by Destination.
    ''' </summary>
    Public Function Add(Optional SourceType As xlListObjectSourceType = xlListObjectSourceType.xlSrcRange, Optional Source As Object = Nothing, Optional LinkSource As Boolean = False, Optional TableStyleName As xlYesNoGuess = xlYesNoGuess.xlGuess, Optional Destination As IRange = Nothing) As IListObject Implements IListObjects.Add
        Dim nativeSource As Object
        ' A range source must reach Excel as its native Range, so the wrapper is unwrapped. Any
        ' other source, such as an external data description, is only resolved through
        ' MissingHelper.
        If TypeOf Source Is IRange Then
            nativeSource = DirectCast(Source, IRange).NativeObject
        Else
            nativeSource = MissingHelper.Resolve(Source)
        End If
        Dim nativeDestination As Object
        ' A supplied Destination is unwrapped. When it is Nothing, the Nothing value goes through
        ' MissingHelper.Resolve instead of being passed raw.
        If Destination IsNot Nothing Then
            nativeDestination = Destination.NativeObject
        Else
            nativeDestination = MissingHelper.Resolve(Destination)
        End If
        ' Arguments go positionally in the order SourceType, Source, LinkSource, the xlYesNoGuess
        ' value, then Destination. The new COM table is wrapped as a ListObject child.
        Return GetChildObject(Of ListObject)(COMObject.Add(SourceType, nativeSource, LinkSource, TableStyleName, nativeDestination))
    End Function

    Public ReadOnly Property Count As Integer Implements IListObjects.Count, IIndexEnumerable(Of IListObject).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IListObject Implements IListObjects.Item, IIndexEnumerable(Of IListObject).Item
        Get
            ' The collection's default member is called directly with a one-based index. Item(2)
            ' therefore returns Excel's third table.
            Return GetChildObject(Of ListObject)(COMObject(index + 1))
        End Get
    End Property

    Public ReadOnly Property Item(name As String) As IListObject Implements IListObjects.Item
        Get
            ' The name overload uses the same default member with a string key, so Excel does the
            ' lookup. The index overload used by enumeration is unaffected.
            Return GetChildObject(Of ListObject)(COMObject(name))
        End Get
    End Property

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IListObject) Implements IEnumerable(Of IListObject).GetEnumerator
        Return New IndexEnumerator(Of IListObject)(Me)
    End Function

End Class

Public Class ListObject : Inherits ExcelObject : Implements IListObject
    Public Sub New(COMListObject As Object, parent As ExcelObject)
        MyBase.New(COMListObject, parent)
    End Sub

    Public Property DisplayName As String Implements IListObject.DisplayName
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            Throw New NotImplementedException
        End Set
    End Property

    Public ReadOnly Property ListColumns As IListColumns Implements IListObject.ListColumns
        Get
            Return GetChildObject(Of ListColumns)(COMObject.ListColumns)
        End Get
    End Property

    Public ReadOnly Property ListRows As IListRows Implements IListObject.ListRows
        Get
            Return GetChildObject(Of ListRows)(COMObject.ListRows)
        End Get
    End Property

    Public ReadOnly Property DataBodyRange As IRange Implements IListObject.DataBodyRange
        Get
            ' DataBodyRange and Range both come back wrapped as Range children of this table.
            ' DataBodyRange covers only the data rows, while Range covers the whole table area.
            Return GetChildObject(Of Range)(COMObject.DataBodyRange)
        End Get
    End Property

    Public Property Name As String Implements IListObject.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property

    Public Property QueryTable As IQueryTable Implements IListObject.QueryTable
        Get
            Throw New NotImplementedException
        End Get
        Set(value As IQueryTable)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property ShowAutoFilter As Boolean Implements IListObject.ShowAutoFilter
        Get
            Return COMObject.ShowAutoFilter
        End Get
        Set(value As Boolean)
            COMObject.ShowAutoFilter = value
        End Set
    End Property

    Public Property ShowHeaders As Boolean Implements IListObject.ShowHeaders
        Get
            Return COMObject.ShowHeaders
        End Get
        Set(value As Boolean)
            COMObject.ShowHeaders = value
        End Set
    End Property

    Public Property ShowTotals As Boolean Implements IListObject.ShowTotals
        Get
            Return COMObject.ShowTotals
        End Get
        Set(value As Boolean)
            COMObject.ShowTotals = value
        End Set
    End Property

    Public ReadOnly Property Range As IRange Implements IListObject.Range
        Get
            Return GetChildObject(Of Range)(COMObject.Range)
        End Get
    End Property

    ''' <summary>
    ''' After Unlist the cells remain but the COM table object no longer represents a table. Members
    ''' of this wrapper are then not expected to work.
    ''' </summary>
    Public Sub Unlist() Implements IListObject.Unlist
        COMObject.Unlist()
    End Sub
End Class

''' <summary>
''' Carries no COM object and does not inherit ExcelObject. It only hands out the marker value that
''' COM interop treats as an omitted optional argument.
''' </summary>
Public Class Missing : Implements IMissing

    Public ReadOnly Property Value As Object Implements IMissing.Value
        Get
            ' System.Reflection.Missing.Value is the single shared marker instance, so every read
            ' returns the same object.
            Return System.Reflection.Missing.Value
        End Get
    End Property
End Class

''' <summary>
''' Wraps the application's multi-threaded calculation settings. Each property reads or writes the
''' COM object directly, with no caching.
''' </summary>
Public Class MultiThreadedCalculation : Inherits ExcelObject : Implements IMultiThreadedCalculation

    Public Sub New(COMListObject As Object, parent As ExcelObject)
        MyBase.New(COMListObject, parent)
    End Sub

    Public Property Enabled As Boolean Implements IMultiThreadedCalculation.Enabled
        Get
            Return COMObject.Enabled
        End Get
        Set(value As Boolean)
            COMObject.Enabled = value
        End Set
    End Property

    Public Property ThreadCount As Integer Implements IMultiThreadedCalculation.ThreadCount
        Get
            Return COMObject.ThreadCount
        End Get
        Set(value As Integer)
            ' The Integer goes unchanged to Excel, so any limits on the thread count are enforced
            ' by Excel, not by this wrapper.
            COMObject.ThreadCount = value
        End Set
    End Property

    Public Property ThreadMode As xlThreadMode Implements IMultiThreadedCalculation.ThreadMode
        Get
            Return COMObject.ThreadMode
        End Get
        Set(value As xlThreadMode)
            COMObject.ThreadMode = value
        End Set
    End Property
End Class
