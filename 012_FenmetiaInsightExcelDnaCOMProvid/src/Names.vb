' Wraps late-bound Excel COM collections (names, OLE objects, pivot caches, pivot fields) and a
' single pivot cache behind the Insight interfaces. Each class hands its COM object to ExcelObject
' and forwards calls to COMObject. Returned COM objects are turned into wrapper instances through
' GetChildObject. Index-based Item properties take zero-based indexes and add one before querying
' the COM collection, and IndexEnumerator walks a collection through its Count and Item. Wrapper
' arguments such as ranges are unwrapped to NativeObject before they reach COM.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Names
    Inherits ExcelObject
    Implements INames, IIndexEnumerable(Of IName)

    ''' <summary>
    ''' CType throws InvalidCastException if the base clone is not a Names instance.
    ''' </summary>
    Public Shadows Function Clone() As INames Implements INames.Clone
        Return CType(MyBase.Clone(), Names)
    End Function

    Public Sub New(COMNames As Object)
        MyBase.New(COMNames)
    End Sub

    Public Sub New(COMNames As Object, parent As ExcelObject)
        MyBase.New(COMNames, parent)
    End Sub


    ''' <summary>
    ''' Although refersTo is declared Optional, it is required: Nothing or an empty string is
    ''' rejected with an argument exception before Excel is touched.
    ''' </summary>
    Public Shadows Function Add(name As String, Optional refersTo As Object = Nothing, Optional ByVal visible As Boolean = True, Optional ByVal macroType As Object = Nothing, Optional ByVal shortcutKey As Object = Nothing, Optional ByVal category As Object = Nothing, Optional ByVal nameLocal As Object = Nothing, Optional ByVal refersToLocal As Object = Nothing, Optional ByVal categoryLocal As Object = Nothing, Optional ByVal refersToR1C1 As Object = Nothing, Optional ByVal refersToR1C1Local As Object = Nothing) As IName Implements INames.Add
        If refersTo Is Nothing Then Throw New ArgumentNullException("refersTo")
        If TypeOf refersTo Is String AndAlso CStr(refersTo) = String.Empty Then Throw New ArgumentException("refersTo of a name to add cannot be an empty string", "refersTo")

        Dim newRefersTo As Object
        ' A Range wrapper is swapped for its NativeObject because the COM Add call needs the Excel
        ' object itself. Any other value, such as a formula string like "=Sheet1!$A$1", is passed
        ' on unchanged.
        If TypeOf refersTo Is Range Then
            newRefersTo = DirectCast(refersTo, Range).NativeObject
        Else
            newRefersTo = refersTo
        End If
        Dim newName As Object = COMObject.Add(name, newRefersTo, visible)
        ' The COM name that Excel returns is wrapped as a Name child of this collection rather
        ' than returned raw.
        Return GetChildObject(Of Name)(newName)
    End Function

    Public Shadows ReadOnly Property Count As Integer Implements INames.Count, IIndexEnumerable(Of IName).Count
        Get
            Return COMObject.Count()
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(index As Integer) As IName Implements IIndexEnumerable(Of IName).Item, INames.Item
        Get
            ' Callers use zero-based indexes while the COM collection is one-based, so index 0
            ' reads COMObject(1). Valid indexes run from 0 to Count - 1.
            Return GetChildObject(Of Name)(COMObject(index + 1))
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(name As String) As IName Implements INames.Item
        Get
            ' Any COM failure on lookup, such as an unknown name, is swallowed and yields Nothing.
            ' The PivotFields name lookup lets the error propagate instead.
            Try
                Dim _name As Object = COMObject(name)
                Return GetChildObject(Of Name)(_name)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Shadows ReadOnly Property Parent As Object Implements INames.Parent
        Get
            Dim result As Object
            ' The wrapper type is chosen from the COM type name. "Worksheet" gives a Worksheet
            ' wrapper, "Workbook" gives a Workbook wrapper, and any other parent gives Nothing.
            Dim oldParent As Object = COMObject.Parent
            Dim parentType As String = TypeName(oldParent)
            If parentType = "Worksheet" Then
                result = GetChildObject(Of Worksheet)(oldParent)
            ElseIf parentType = "Workbook" Then
                result = GetChildObject(Of Workbook)(oldParent)
            Else
                result = Nothing
            End If
            Return result
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private Function GetEnumerator() As IEnumerator(Of IName) Implements IEnumerable(Of IName).GetEnumerator
        ' The enumerator reads through Count and the zero-based Item, so it sees the collection as
        ' it is at each step.
        Return New IndexEnumerator(Of IName)(Me)
    End Function

    Public Shadows Sub RemoveAt(index As Integer) Implements INames.RemoveAt
        ' The steps run in order: fetch the wrapper, delete the name in Excel, dispose the
        ' wrapper, then drop it from childObjects using its COM object id.
        Dim namedItem As IName = Item(index)
        namedItem.Delete()
        DirectCast(namedItem, IDisposable).Dispose()
        childObjects.Remove(GetCOMObjectId(namedItem))
    End Sub


    Private Shadows Sub IExcelEnumerable_Dispose(keepChildren As Boolean) Implements IExcelEnumerable(Of IName).Dispose
        ' When keepChildren is set, the Name children are detached with RemoveChildrenOfType
        ' before Dispose runs. Otherwise Dispose runs with them still attached.
        If keepChildren Then
            Me.RemoveChildrenOfType(GetType(Name))
        End If
        Me.Dispose()
    End Sub

End Class

Public Class OLEObjects
    Inherits ExcelObject
    Implements IOLEObjects
    Public Sub New(COMOLEObjects As Object, parent As ExcelObject)
        MyBase.New(COMOLEObjects, parent)
    End Sub

    Shadows Function Add(Optional ClassType As String = "", Optional FileName As String = "", Optional Link As Boolean = False, Optional DisplayAsIcon As Boolean = False,
                      Optional IconFileName As String = "", Optional IconIndex As Integer = -1, Optional IconLabel As String = "",
                      Optional Left As Double = -1, Optional Top As Double = -1, Optional Width As Double = -1, Optional Height As Double = -1) As Object Implements IOLEObjects.Add
        ' ClassType, FileName, IconIndex and the four position and size values go through
        ' MissingHelper.Resolve with their declared defaults. For example, Left = -1 is resolved
        ' against -1.0. The result of Excel's Add is returned as a raw COM object, not a wrapper.
        Return COMObject.Add(MissingHelper.Resolve(ClassType, String.Empty), MissingHelper.Resolve(FileName, String.Empty), Link, DisplayAsIcon, IconFileName, MissingHelper.Resolve(IconIndex, -1), IconLabel, MissingHelper.Resolve(Left, -1.0), MissingHelper.Resolve(Top, -1.0), MissingHelper.Resolve(Width, -1.0), MissingHelper.Resolve(Height, -1.0))
    End Function
End Class

Public Class PivotCaches
    Inherits ExcelObject
    Implements IPivotCaches, IIndexEnumerable(Of IPivotCache)

    Public Sub New(COMPivotCaches As Object, parent As ExcelObject)
        MyBase.New(COMPivotCaches, parent)
    End Sub

    Public Function Create(sourceType As XlPivotTableSourceType, Optional SourceData As Object = Nothing, Optional Version As Object = Nothing) As IPivotCache Implements IPivotCaches.Create
        ' SourceData and Version go through MissingHelper.Resolve, and the new COM cache is
        ' wrapped as a PivotCache child.
        Return GetChildObject(Of PivotCache)(COMObject.Create(sourceType, MissingHelper.Resolve(SourceData), MissingHelper.Resolve(Version)))
    End Function

    Public Function Add(sourceType As XlPivotTableSourceType, Optional SourceData As Object = Nothing) As IPivotCache Implements IPivotCaches.Add
        ' This works like Create but takes no Version argument.
        Return GetChildObject(Of PivotCache)(COMObject.Add(sourceType, MissingHelper.Resolve(SourceData)))
    End Function

    Public Shadows ReadOnly Property Count As Integer Implements IPivotCaches.Count, IIndexEnumerable(Of IPivotCache).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public Shadows ReadOnly Property Item(index As Integer) As IPivotCache Implements IIndexEnumerable(Of IPivotCache).Item, IPivotCaches.Item
        Get
            ' The index is zero-based here and shifted by one for the COM collection, so index 0
            ' is the first cache.
            Return GetChildObject(Of PivotCache)(COMObject(index + 1))
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' This forwards to the typed enumerator so that both enumeration paths share one
        ' IndexEnumerator.
        Return Me.GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IPivotCache) Implements IEnumerable(Of IPivotCache).GetEnumerator
        Return New IndexEnumerator(Of IPivotCache)(Me)
    End Function

End Class

Public Class PivotCache
    Inherits ExcelObject
    Implements IPivotCache

    Public Shadows Function Clone() As IPivotCache Implements IPivotCache.Clone
        ' CType throws InvalidCastException if the base clone is not a PivotCache.
        Return CType(MyBase.Clone, PivotCache)
    End Function

    Public Sub New(COMPivotCache As Object)
        MyBase.New(COMPivotCache)
    End Sub

    Public Sub New(COMPivotCache As Object, parent As ExcelObject)
        MyBase.New(COMPivotCache, parent)
    End Sub

    ''' <summary>
    ''' ReadData is declared with default Nothing, which for a Boolean means False. That value is
    ''' passed straight to Excel rather than through MissingHelper.
    ''' </summary>
    Public Function CreatePivotTable(TableDestination As Object, Optional TableName As String = Nothing, Optional ReadData As Boolean = Nothing, Optional DefaultVersion As Object = Nothing) As IPivotTable Implements IPivotCache.CreatePivotTable
        Dim destination As Object = TableDestination
        ' An IRange destination is unwrapped to its NativeObject. Any other destination value is
        ' passed on as given.
        If TypeOf TableDestination Is IRange Then
            destination = DirectCast(TableDestination, IRange).NativeObject
        End If
        Dim newPivotTable As Object = COMObject.CreatePivotTable(MissingHelper.Resolve(destination), MissingHelper.Resolve(TableName), ReadData)
        ' The COM pivot table is returned wrapped as a PivotTable child.
        Return GetChildObject(Of PivotTable)(newPivotTable)
    End Function

    Public Property RecordSet() As ADODB.Recordset Implements IPivotCache.RecordSet
        Get
            ' The ADODB Recordset is read from and written to the COM cache directly, with no
            ' wrapping.
            Return COMObject.RecordSet
        End Get
        Set(value As ADODB.Recordset)
            COMObject.RecordSet = value
        End Set
    End Property

    Public Sub Refresh() Implements IPivotCache.Refresh
        COMObject.Refresh()
    End Sub

    Public ReadOnly Property WorkbookConnection As IWorkbookConnection Implements IPivotCache.WorkbookConnection
        Get
            ' The connection comes back wrapped as a WorkbookConnection child of this cache.
            Return GetChildObject(Of WorkbookConnection)(COMObject.WorkbookConnection)
        End Get
    End Property

    Public Property Connection As String Implements IPivotCache.Connection
        Get
            Return COMObject.Connection
        End Get
        Set(value As String)
            COMObject.Connection = value
        End Set
    End Property

    Public ReadOnly Property Index As Integer Implements IPivotCache.Index
        Get
            ' Index is read straight from Excel and is not shifted, unlike the zero-based Item
            ' index of the owning collection.
            Return COMObject.Index
        End Get
    End Property
End Class


Public Class PivotFields
    Inherits ExcelObject
    Implements IPivotFields, IIndexEnumerable(Of IPivotField)

    Public Sub New(COMPivotFields As Object, parent As ExcelObject)
        MyBase.New(COMPivotFields, parent)
    End Sub

    Public Shadows ReadOnly Property Count As Integer Implements IPivotFields.Count, IIndexEnumerable(Of IPivotField).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public Shadows ReadOnly Property Item(index As Integer) As IPivotField Implements IIndexEnumerable(Of IPivotField).Item, IPivotFields.Item
        Get
            ' Index 0 maps to COMObject(1), matching the other collections.
            Return GetChildObject(Of PivotField)(COMObject(index + 1))
        End Get
    End Property

    Public Shadows ReadOnly Property Item(name As String) As IPivotField Implements IPivotFields.Item
        Get
            ' Unlike Names, a failed lookup by name is not caught, so the COM error reaches the
            ' caller.
            Return GetChildObject(Of PivotField)(COMObject(name))
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IPivotField) Implements IEnumerable(Of IPivotField).GetEnumerator
        ' Enumeration relies on Count and the zero-based Item through IndexEnumerator.
        Return New IndexEnumerator(Of IPivotField)(Me)
    End Function
End Class
