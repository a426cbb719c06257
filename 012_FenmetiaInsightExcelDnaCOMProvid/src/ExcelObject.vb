' Wraps Excel COM objects in a parent/child tree. Each wrapper records its parent, its nesting
' depth and the thread that created it, and caches the child wrappers it hands out in a
' DisposableDictionary keyed by COM identity plus wrapper type. Derived classes pass a raw COM
' object to GetChildObject, which returns the cached wrapper, the parent itself, or a new wrapper
' built through a cached (COM object, parent) constructor. Calls check the creating thread first.
' Disposing a wrapper disposes its whole subtree and, for wrappers made on background threads,
' releases the COM reference.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Fenmetia.Insight.Interfaces.Excel

Public MustInherit Class ExcelObject
    Implements IExcelObject


    ''' <summary>
    ''' The raw COM object is cleared on dispose, after which the COMObject property throws.
    ''' </summary>
    Private _comObject As Object
    Private ReadOnly _parent As ExcelObject
    Private ReadOnly _nestDepth As Integer


    ''' <summary>
    ''' Created lazily through ChildObjects, it holds this wrapper's children so that they are
    ''' disposed with it.
    ''' </summary>
    Private _childObjects As DisposableDictionary

    Private _createdOnThreadId As Integer

    Protected ReadOnly Property createdOnThreadId As Integer
        Get
            Return _createdOnThreadId
        End Get

    End Property
    ''' <summary>
    ''' This cache is shared across all wrapper types and threads, so every access is made under a
    ''' lock.
    ''' </summary>
    Private Shared ReadOnly constructorDictionary As Dictionary(Of Type, ConstructorInfo) = New Dictionary(Of Type, ConstructorInfo)

    Protected Sub New(ByVal COMObject As Object)
        Me.New(COMObject, Nothing)
    End Sub

    ''' <summary>
    ''' Root wrappers have depth 0 and each child is one level deeper than its parent. A parent at
    ''' depth 1000 still yields a child at 1001, but a parent at 1001 makes this constructor throw.
    ''' </summary>
    Protected Sub New(ByVal COMObject As Object, ByVal parent As ExcelObject)
        If parent IsNot Nothing Then
            If parent.DepthCount > 1000 Then
                Throw New NestDepthException("Unable to create " & Me.GetType().Name & " as it would be too deeply nested, maximum nest depth is " & 1000 & ". Refactor the code to create the object in different way.")
            End If
            Me._parent = parent
            _nestDepth = parent.DepthCount + 1
        End If
        Me._comObject = COMObject
        ' The creating thread is recorded so ValidateThread can reject use from other threads and
        ' Dispose can decide whether to release the COM reference.
        _createdOnThreadId = Thread.CurrentThread.ManagedThreadId
    End Sub


    Protected Function GetCOMObjectId(COMObject As Object) As String
        ' Under the COM identity rule, every reference to one object gives the same IUnknown
        ' pointer, so its numeric text works as an identity key. The extra reference taken here is
        ' released at once.
        Dim ptr As IntPtr = Marshal.GetIUnknownForObject(COMObject)
        Dim result As String = ptr.ToString()
        Marshal.Release(ptr)
        ptr = IntPtr.Zero
        Return result
    End Function

    Protected Sub ValidateThread()
        If createdOnThreadId = Thread.CurrentThread.ManagedThreadId Then
            Return
        End If
        Throw New InvalidOperationException("Cross-thread operation not valid: " & Me.GetType().Name & " Accessed on thread other than the one it was created on. This can lead to issues clearing up child objects it creates and prevent excel from shutting down cleanly.")
    End Sub

    Private Function CreateInstance(Of T)(ByVal COMObject As Object) As T
        Dim typ As Type = GetType(T)
        Dim ctor As ConstructorInfo

        SyncLock constructorDictionary
        If constructorDictionary.ContainsKey(typ) Then
            ctor = constructorDictionary(typ)
        Else
            ' Child wrappers are built from (COM object, parent). The second lookup covers types
            ' whose first parameter is MarshalByRefObject.
            ctor = typ.GetConstructor(New Type() {GetType(Object), GetType(ExcelObject)})
            If ctor Is Nothing Then ctor = typ.GetConstructor(New Type() {GetType(MarshalByRefObject), GetType(ExcelObject)}) 'top level objects are not ExcelObject

            constructorDictionary.Add(typ, ctor)
        End If
        End SyncLock

        ' Me is passed as the parent, so the new wrapper's depth is this wrapper's depth plus one.
        Return ctor.Invoke(New Object() {COMObject, Me})
    End Function

    Protected Function GetChildObject(Of T As ExcelObject)(ByVal COMObject As Object) As T
        ValidateThread()
        Dim result As T
        ' The key joins the pointer text and the type name, so pointer 123456 with T = Application
        ' gives "123456Application". One COM object can therefore hold separate wrappers of
        ' different types.
        Dim cOMObjectId As String = GetCOMObjectId(COMObject) & GetType(T).Name
        If Not ChildObjects.ContainsKey(cOMObjectId) Then
            ' When the requested object is the parent itself, the parent is returned rather than
            ' creating a second wrapper nested under its own child.
            If _parent IsNot Nothing AndAlso TypeOf _parent Is T AndAlso GetCOMObjectId(_parent.COMObject) & GetType(T).Name = cOMObjectId Then
                result = CType(_parent, T)
                Return result
            End If
            ' only remove children of the same type when on the main thread
            If Not IsOnBackgroundThread Then RemoveChildrenOfType(GetType(T))

            ' With the removal above, the main thread keeps at most one child per wrapper type
            ' through this overload, while background threads keep every child.
            ChildObjects.Add(cOMObjectId, CreateInstance(Of T)(COMObject))
        ElseIf ChildObjects(cOMObjectId).IsDisposed Then
            ' only remove children of the same type when on the main thread
            If Not IsOnBackgroundThread Then RemoveChildrenOfType(GetType(T))

            ' A disposed cached wrapper is replaced in place under the same key.
            ChildObjects(cOMObjectId) = CreateInstance(Of T)(COMObject)
        End If
        result = CType(ChildObjects(cOMObjectId), T)
        Return result
    End Function

    Protected Function GetChildObject(Of T As ExcelObject)(ByVal COMObject As Object, param3 As Object) As T
        ValidateThread()
        Dim result As T
        ' Only background threads cache these children, and they are keyed by the pointer alone.
        ' On the main thread each call builds a new, untracked wrapper that also receives param3.
        If IsOnBackgroundThread Then
            Dim cOMObjectId As String = GetCOMObjectId(COMObject)
            If Not ChildObjects.ContainsKey(cOMObjectId) Then
                Me.ChildObjects.Add(cOMObjectId, CType(Activator.CreateInstance(GetType(T), COMObject, Me, param3), ExcelObject))
            ElseIf ChildObjects(cOMObjectId).IsDisposed Then
                ChildObjects(cOMObjectId) = CType(Activator.CreateInstance(GetType(T), COMObject, Me, param3), ExcelObject)
            End If
            result = CType(ChildObjects(cOMObjectId), T)
            Return result
        End If
        result = CType(Activator.CreateInstance(GetType(T), COMObject, Me, param3), T)
        Return result
    End Function

    Protected Sub RemoveChildrenOfType(ByVal type As Type)
        ' The loop walks backwards so that removals do not shift indexes it has not yet visited.
        ' Keys match by suffix, ignoring case.
        For i As Integer = ChildObjects.Count - 1 To 0 Step -1
            Dim key As String = ChildObjects.Keys.ElementAtOrDefault(i)
            If key.EndsWith(type.Name, StringComparison.OrdinalIgnoreCase) Then ChildObjects.Remove(key)
        Next
    End Sub

    Protected Friend ReadOnly Property COMObject As Object
        Get
            If _isDisposed Then
                Throw New ObjectDisposedException("COMObject")
            End If
            Return _comObject
        End Get
    End Property

    Protected ReadOnly Property DepthCount As Integer
        Get
            Return _nestDepth
        End Get
    End Property

    Protected ReadOnly Property ChildObjects As DisposableDictionary
        Get
            If Me._childObjects Is Nothing Then Me._childObjects = New DisposableDictionary
            Return Me._childObjects
        End Get
    End Property


    ''' <summary>
    ''' This is a late-bound call on the raw COM object, and the resulting Application wrapper is
    ''' cached like any other child.
    ''' </summary>
    Public Overridable ReadOnly Property Application As IApplication Implements IExcelObject.Application
        Get
            Return GetChildObject(Of Application)(COMObject.Application)
        End Get
    End Property


    Private Property IsClone As Boolean

    Protected ReadOnly Property IsOnBackgroundThread As Boolean
        Get
            ' Any managed thread id above 1 counts as a background thread.
            Return createdOnThreadId > 1
        End Get
    End Property

    Private _isDisposed As Boolean
    Friend ReadOnly Property IsDisposed As Boolean
        Get
            Return _isDisposed
        End Get
    End Property

    ''' <summary>
    ''' Children are disposed before this wrapper. The COM reference is released explicitly only for
    ''' non-clones created on a background thread; clones share their source's COM object, so
    ''' releasing it from a clone would affect the source.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Me._isDisposed Then Return
        If disposing Then
            ChildObjects.Dispose()
            If Not Me.IsClone AndAlso IsOnBackgroundThread AndAlso _comObject IsNot Nothing AndAlso Marshal.IsComObject(_comObject) Then
                Marshal.ReleaseComObject(_comObject)
            End If
        End If
        ' Add code here to release the unmanaged resource.
        _comObject = Nothing
        ' Note that this is not thread safe.
        _isDisposed = True
    End Sub

    ' Do not make this method overridable.
    ' A derived class should not be allowed
    ' to override this method.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        ' Take yourself off of the finalization queue 
        ' to prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    Protected Function Clone() As Object Implements ICloneable.Clone
        ' The clone is built through a one-argument constructor of the same type on the same COM
        ' object. IsClone stops its Dispose from releasing that shared object.
        Dim result As ExcelObject = CType(Activator.CreateInstance(Me.GetType(), Me.COMObject), ExcelObject)
        result.IsClone = True
        Return result
    End Function

End Class
