Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Wraps the host's Application object. The wrapper the add-in keeps for its lifetime
''' (isWrapping) advises an IAppEventsSink on the host's application events and raises them as
''' this object's events; short-lived wrappers raise none.
''' </summary>
Public Class Application
    Inherits ExcelObject
    Implements IApplication

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses below bind to whatever sink is assigned
    ''' here. It stays Nothing unless HookEvents runs, so a wrapper built without isWrapping never
    ''' raises any of its events.
    ''' </summary>
    Private WithEvents _sink As IAppEventsSink
    ''' <summary>
    ''' Filled by FindConnectionPoint in HookEvents and kept so that UnhookEvents can unadvise on
    ''' the same point. Nothing here means there is nothing to undo.
    ''' </summary>
    Private _connectionPoint As IConnectionPoint
    ''' <summary>
    ''' Cookie returned by Advise. Unadvise needs exactly this value to detach the sink that was
    ''' registered.
    ''' </summary>
    Private _cookie As Integer
    ''' <summary>
    ''' Set only by Quit and read by Quitting. It is never cleared, and it stays False if the host
    ''' is closed by any route other than this wrapper's Quit.
    ''' </summary>
    Private _quitting As Boolean
    ''' <summary>
    ''' Per-instance lists, called only from this instance's sink. A handler hooked on a wrapper
    ''' whose sink was never advised is never called.
    ''' </summary>
    Private ReadOnly _windowActivateHandlers As New List(Of IAppEventHandler)
    Private ReadOnly _windowDeactivateHandlers As New List(Of IAppEventHandler)
    ''' <summary>
    ''' Shared, so that a workbook wrapper can unhook what the application wrapper hooked.
    ''' </summary>
    Friend Shared ReadOnly WorkbookDeactivateHandlers As New List(Of IWorkbookEventHandler)
    ''' <summary>
    ''' Worksheet deactivation handlers by the sheet's COM identity.
    ''' </summary>
    Private Shared ReadOnly _sheetDeactivateHandlers As New Dictionary(Of String, List(Of EventHandler))

    ''' <summary>
    ''' Creates the list the first time a sheet id is seen. Adding the same handler twice makes
    ''' Sink_SheetDeactivate call it twice. No removal path is declared in this class.
    ''' </summary>
    Friend Shared Sub AddSheetDeactivateHandler(sheetId As String, handler As EventHandler)
        If Not _sheetDeactivateHandlers.ContainsKey(sheetId) Then _sheetDeactivateHandlers.Add(sheetId, New List(Of EventHandler))
        _sheetDeactivateHandlers(sheetId).Add(handler)
    End Sub

    ''' <summary>
    ''' Builds a wrapper without hooking events, the form used for short-lived wrappers.
    ''' </summary>
    Public Sub New(COMApplication As Object)
        Me.New(COMApplication, False)
    End Sub

    ''' <summary>
    ''' Only the isWrapping form advises the sink. A second wrapping instance on the same
    ''' application would advise a second sink, and every event would then be raised on both
    ''' wrappers.
    ''' </summary>
    Public Sub New(COMApplication As Object, isWrapping As Boolean)
        MyBase.New(COMApplication)
        If isWrapping Then HookEvents()
    End Sub

    ''' <summary>
    ''' Child form: records the parent through the base constructor and hooks no events.
    ''' </summary>
    Public Sub New(COMApplication As Object, parent As ExcelObject)
        MyBase.New(COMApplication, parent)
    End Sub

    ''' <summary>
    ''' Same as the parent form above, but with isWrapping True it also advises the sink.
    ''' </summary>
    Public Sub New(COMApplication As Object, parent As ExcelObject, isWrapping As Boolean)
        MyBase.New(COMApplication, parent)
        If isWrapping Then HookEvents()
    End Sub

#Region "Events"

    Public Event SheetActivate(Sh As IWorksheet) Implements IApplication.SheetActivate
    Public Event SheetBeforeDoubleClick(Sh As IWorksheet, Target As IRange, ByRef Cancel As Boolean) Implements IApplication.SheetBeforeDoubleClick
    Public Event SheetBeforeRightClick(Sh As IWorksheet, Target As IRange, ByRef Cancel As Boolean) Implements IApplication.SheetBeforeRightClick
    Public Event SheetChange(Sh As IWorksheet, Target As IRange) Implements IApplication.SheetChange
    Public Event SheetDeactivate(Sh As IWorksheet) Implements IApplication.SheetDeactivate
    Public Event WorkbookOpen(Wb As IWorkbook) Implements IApplication.WorkbookOpen
    Public Event WorkbookNewSheet(Wb As IWorkbook, Sh As IWorksheet) Implements IApplication.WorkbookNewSheet
    Public Event SheetSelectionChange(Sh As IWorksheet, Target As IRange) Implements IApplication.SheetSelectionChange
    Public Event WorkbookBeforeClose(Wb As IWorkbook, ByRef Cancel As Boolean) Implements IApplication.WorkbookBeforeClose
    Public Event WorkbookBeforeSave(Wb As IWorkbook, SaveAsUI As Boolean, ByRef Cancel As Boolean) Implements IApplication.WorkbookBeforeSave
    Public Event AfterCalculate() Implements IApplication.AfterCalculate
    Public Event SheetPivotTableUpdate(Sh As IWorksheet, Target As IPivotTable) Implements IApplication.SheetPivotTableUpdate
    Public Event WorkbookActivate(Wb As IWorkbook) Implements IApplication.WorkbookActivate
    Public Event WindowActivate(Wb As IWorkbook, Wn As IWindow) Implements IApplication.WindowActivate
    Public Event WindowDeactivate(Wb As IWorkbook, Wn As IWindow) Implements IApplication.WindowDeactivate

    ''' <summary>
    ''' Advises the sink on the host's AppEvents connection point; the host then calls the sink for
    ''' each application event until Dispose unadvises it.
    ''' </summary>
    Private Sub HookEvents()
        ' If the COM object does not expose IConnectionPointContainer, the method returns early.
        ' _sink then stays Nothing and no events ever arrive.
        Dim container As IConnectionPointContainer = TryCast(COMObject, IConnectionPointContainer)
        If container Is Nothing Then Return
        ' The sink is created before Advise because Advise registers this exact instance. The
        ' WithEvents assignment is what wires the Handles methods below to it.
        _sink = New IAppEventsSink
        ' The connection point is looked up by the GUID declared on the IAppEvents interface type,
        ' so that GUID must match the host's application events interface.
        Dim iid As Guid = GetType(IAppEvents).GUID
        ' FindConnectionPoint returns the point through its ByRef argument. _connectionPoint must
        ' be set before the next line can advise on it.
        container.FindConnectionPoint(iid, _connectionPoint)
        ' Advise gives back the cookie that UnhookEvents passes to Unadvise. From here on the host
        ' calls into _sink on its own schedule.
        _connectionPoint.Advise(_sink, _cookie)
    End Sub

    ''' <summary>
    ''' After the first call _connectionPoint is Nothing, so a later call returns at once instead of
    ''' unadvising a cookie a second time.
    ''' </summary>
    Private Sub UnhookEvents()
        If _connectionPoint Is Nothing Then Return
        ' Unadvise comes before the fields are cleared, because it needs both the connection point
        ' and the cookie.
        _connectionPoint.Unadvise(_cookie)
        _connectionPoint = Nothing
        ' Setting the WithEvents field to Nothing also detaches the Handles methods from the old
        ' sink.
        _sink = Nothing
    End Sub

    ''' <summary>
    ''' Unhooking happens only on explicit disposal. When disposing is False, the advise is left in
    ''' place, and the base class still runs its own cleanup after this.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then UnhookEvents()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Each Sink_ method forwards the host's call to the matching public event with the same
    ''' arguments, so listeners see the wrapped IWorksheet, IRange and IWorkbook objects that the
    ''' sink supplies.
    ''' </summary>
    Private Sub Sink_SheetActivate(Sh As IWorksheet) Handles _sink.SheetActivate
        RaiseEvent SheetActivate(Sh)
    End Sub

    ''' <summary>
    ''' Cancel is passed ByRef through RaiseEvent. A listener that sets it to True hands True back
    ''' to the sink, and from there to the host, which can cancel the double-click action.
    ''' </summary>
    Private Sub Sink_SheetBeforeDoubleClick(Sh As IWorksheet, Target As IRange, ByRef Cancel As Boolean) Handles _sink.SheetBeforeDoubleClick
        RaiseEvent SheetBeforeDoubleClick(Sh, Target, Cancel)
    End Sub

    Private Sub Sink_SheetBeforeRightClick(Sh As IWorksheet, Target As IRange, ByRef Cancel As Boolean) Handles _sink.SheetBeforeRightClick
        RaiseEvent SheetBeforeRightClick(Sh, Target, Cancel)
    End Sub

    Private Sub Sink_SheetChange(Sh As IWorksheet, Target As IRange) Handles _sink.SheetChange
        RaiseEvent SheetChange(Sh, Target)
    End Sub

    Private Sub Sink_SheetDeactivate(Sh As IWorksheet) Handles _sink.SheetDeactivate
        ' The public event fires first. The per-sheet handlers registered with
        ' AddSheetDeactivateHandler run after it.
        RaiseEvent SheetDeactivate(Sh)
        Dim handlers As List(Of EventHandler) = Nothing
        ' The lookup key comes from the native object behind Sh, so it must be computed the same
        ' way as the sheetId given to AddSheetDeactivateHandler. The CType requires Sh to be this
        ' library's Worksheet.
        If _sheetDeactivateHandlers.TryGetValue(GetCOMObjectId(CType(Sh, Worksheet).NativeObject), handlers) Then
            ' The list is copied before the loop so that a handler can unregister itself, or
            ' register another, without breaking the enumeration.
            For Each handler In handlers.ToList()
                handler(Sh, EventArgs.Empty)
            Next
        End If
    End Sub

    Private Sub Sink_WorkbookOpen(Wb As IWorkbook) Handles _sink.WorkbookOpen
        RaiseEvent WorkbookOpen(Wb)
    End Sub

    Private Sub Sink_WorkbookNewSheet(Wb As IWorkbook, Sh As IWorksheet) Handles _sink.WorkbookNewSheet
        RaiseEvent WorkbookNewSheet(Wb, Sh)
    End Sub

    Private Sub Sink_SheetSelectionChange(Sh As IWorksheet, Target As IRange) Handles _sink.SheetSelectionChange
        RaiseEvent SheetSelectionChange(Sh, Target)
    End Sub

    Private Sub Sink_WorkbookBeforeClose(Wb As IWorkbook, ByRef Cancel As Boolean) Handles _sink.WorkbookBeforeClose
        ' Cancel travels back through ByRef, so a listener can stop the workbook from closing.
        RaiseEvent WorkbookBeforeClose(Wb, Cancel)
    End Sub

    Private Sub Sink_WorkbookBeforeSave(Wb As IWorkbook, SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles _sink.WorkbookBeforeSave
        ' SaveAsUI is passed by value and only Cancel can be changed by listeners.
        RaiseEvent WorkbookBeforeSave(Wb, SaveAsUI, Cancel)
    End Sub

    Private Sub Sink_AfterCalculate() Handles _sink.AfterCalculate
        RaiseEvent AfterCalculate()
    End Sub

    Private Sub Sink_SheetPivotTableUpdate(Sh As IWorksheet, Target As IPivotTable) Handles _sink.SheetPivotTableUpdate
        RaiseEvent SheetPivotTableUpdate(Sh, Target)
    End Sub

    Private Sub Sink_WorkbookActivate(Wb As IWorkbook) Handles _sink.WorkbookActivate
        RaiseEvent WorkbookActivate(Wb)
    End Sub

    Private Sub Sink_WorkbookDeactivate(Wb As IWorkbook) Handles _sink.WorkbookDeactivate
        ' No public event is raised here. Only the shared list is called, so handlers hooked
        ' through any Application instance run when this instance's sink fires. The list is copied
        ' first so handlers can unhook while running.
        For Each handler In WorkbookDeactivateHandlers.ToList()
            handler(Wb, EventArgs.Empty)
        Next
    End Sub

    ''' <summary>
    ''' The sink supplies the concrete Window type, which is passed where the event and the handlers
    ''' expect an IWindow.
    ''' </summary>
    Private Sub Sink_WindowActivate(Wb As IWorkbook, Wn As Window) Handles _sink.WindowActivate
        RaiseEvent WindowActivate(Wb, Wn)
        ' Hooked handlers run after the public event, each receiving this wrapper as the sender.
        ' The list is copied first so a handler can unhook during the call.
        For Each handler In _windowActivateHandlers.ToList()
            handler(Me, Wb, Wn)
        Next
    End Sub

    Private Sub Sink_WindowDeactivate(Wb As IWorkbook, Wn As Window) Handles _sink.WindowDeactivate
        ' Same order as WindowActivate: the public event first, then a snapshot of the hooked
        ' handlers.
        RaiseEvent WindowDeactivate(Wb, Wn)
        For Each handler In _windowDeactivateHandlers.ToList()
            handler(Me, Wb, Wn)
        Next
    End Sub

    Public Sub Hook_WindowActivate(handler As IAppEventHandler) Implements IApplication.Hook_WindowActivate
        ' Duplicates are allowed, and each copy is called once per event.
        _windowActivateHandlers.Add(handler)
    End Sub

    Public Sub Unhook_WindowActivate(handler As IAppEventHandler) Implements IApplication.Unhook_WindowActivate
        ' List.Remove takes out only the first matching entry, so a handler added twice must be
        ' unhooked twice.
        _windowActivateHandlers.Remove(handler)
    End Sub

    Public Sub Hook_WindowDeactivate(handler As IAppEventHandler) Implements IApplication.Hook_WindowDeactivate
        _windowDeactivateHandlers.Add(handler)
    End Sub

    Public Sub Unhook_WindowDeactivate(handler As IAppEventHandler) Implements IApplication.Unhook_WindowDeactivate
        _windowDeactivateHandlers.Remove(handler)
    End Sub

    Public Sub Hook_WorkbookDeactivate(handler As IWorkbookEventHandler) Implements IApplication.Hook_WorkbookDeactivate
        ' This writes to the shared list. The handler therefore stays registered after this
        ' wrapper is disposed, until some instance unhooks it.
        WorkbookDeactivateHandlers.Add(handler)
    End Sub

    Public Sub Unhook_WorkbookDeactivate(handler As IWorkbookEventHandler) Implements IApplication.Unhook_WorkbookDeactivate
        WorkbookDeactivateHandlers.Remove(handler)
    End Sub

#End Region

#Region "IApplication"

    Public Overrides ReadOnly Property Application As IApplication
        Get
            ' The root wrapper returns itself, so Application walks from any child end here.
            Return Me
        End Get
    End Property

    Public ReadOnly Property OriginalApplication As Object Implements IApplication.OriginalApplication
        Get
            ' This is the raw COM object, not a wrapper. Callers using it bypass GetChildObject
            ' wrapping.
            Return COMObject
        End Get
    End Property

    Public ReadOnly Property ActiveCell As IRange Implements IApplication.ActiveCell
        Get
            ' This is a late-bound call. Excel yields Nothing when no workbook is open, and that
            ' case is passed on instead of being wrapped.
            Dim cell As Object = COMObject.ActiveCell
            If cell Is Nothing Then Return Nothing
            Return GetChildObject(Of Range)(cell)
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As IWorksheet Implements IApplication.ActiveSheet
        Get
            ' A chart sheet can be active; only worksheets are wrapped.
            Dim sheet As Object = COMObject.ActiveSheet
            ' TypeName reports the COM class name. A chart sheet reports "Chart" and so comes back
            ' as Nothing, as does a missing sheet.
            If sheet Is Nothing OrElse TypeName(sheet) <> "Worksheet" Then Return Nothing
            Return GetChildObject(Of Worksheet)(sheet)
        End Get
    End Property

    Public ReadOnly Property ActiveWorkbook As IWorkbook Implements IApplication.ActiveWorkbook
        Get
            ' Nothing when no workbook is open. Otherwise it is wrapped as a child of this
            ' application.
            Dim book As Object = COMObject.ActiveWorkbook
            If book Is Nothing Then Return Nothing
            Return GetChildObject(Of Workbook)(book)
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As IWindow Implements IApplication.ActiveWindow
        Get
            Dim window As Object = COMObject.ActiveWindow
            If window Is Nothing Then Return Nothing
            Return GetChildObject(Of Window)(window)
        End Get
    End Property

    Public ReadOnly Property AutoCorrect As IAutoCorrect Implements IApplication.AutoCorrect
        Get
            Return GetChildObject(Of AutoCorrect)(COMObject.AutoCorrect)
        End Get
    End Property

    Public ReadOnly Property Build As String Implements IApplication.Build
        Get
            ' CStr makes a string of whatever type the late-bound Build returns.
            Return CStr(COMObject.Build)
        End Get
    End Property

    Public Sub Calculate() Implements IApplication.Calculate
        COMObject.Calculate()
    End Sub

    Public Sub CalculateFull() Implements IApplication.CalculateFull
        COMObject.CalculateFull()
    End Sub

    Public Property Calculation As CalculationMode Implements IApplication.Calculation
        Get
            ' The host returns a number, which is cast straight to the enum. A value outside its
            ' members still passes the cast.
            Return CType(COMObject.Calculation, CalculationMode)
        End Get
        Set(value As CalculationMode)
            COMObject.Calculation = value
        End Set
    End Property

    Public ReadOnly Property CalculationState As xlCalculationState Implements IApplication.CalculationState
        Get
            Return CType(COMObject.CalculationState, xlCalculationState)
        End Get
    End Property

    ''' <summary>
    ''' The cell whose formula is being calculated; Nothing when the call does not come from a cell.
    ''' </summary>
    Public Function Caller() As IRange Implements IApplication.Caller
        Dim result As Object
        Try
            ' Reading Caller outside a calculation context can throw a COMException. That case is
            ' reported as Nothing rather than propagated.
            result = COMObject.Caller
        Catch ex As COMException
            Return Nothing
        End Try
        ' Caller may also yield non-range values, for instance when a macro is started some other
        ' way. Only a "Range" is wrapped, and anything else becomes Nothing.
        If result Is Nothing OrElse TypeName(result) <> "Range" Then Return Nothing
        Return GetChildObject(Of Range)(result)
    End Function

    Public Property Caption As String Implements IApplication.Caption
        Get
            Return COMObject.Caption
        End Get
        Set(value As String)
            COMObject.Caption = value
        End Set
    End Property

    Default Public ReadOnly Property Cells(rowIndex As Integer, colIndex As Integer) As IRange Implements IApplication.Cells
        Get
            ' Excel's Application.Cells refers to the active sheet, so the indices are 1-based
            ' there.
            Return GetChildObject(Of Range)(COMObject.Cells(rowIndex, colIndex))
        End Get
    End Property

    Public ReadOnly Property COMAddins As ICOMAddins Implements IApplication.COMAddins
        Get
            Return GetChildObject(Of ComAddins)(COMObject.COMAddins)
        End Get
    End Property

    Public ReadOnly Property CommandBars As ICommandBars Implements IApplication.CommandBars
        Get
            Return GetChildObject(Of CommandBars)(COMObject.CommandBars)
        End Get
    End Property

    ''' <summary>
    ''' Zero stands for "not given" in both enums. The value is passed to MissingHelper.Resolve
    ''' together with that zero, as with relativeTo.
    ''' </summary>
    Public Function ConvertFormula(formula As Object, fromReferenceStyle As xlReferenceStyle, Optional toReferenceStyle As xlReferenceStyle = CType(0, xlReferenceStyle), Optional toAbsolute As xlReferenceType = CType(0, xlReferenceType), Optional relativeTo As IRange = Nothing) As Object Implements IApplication.ConvertFormula
        Dim nativeRelativeTo As Object = Nothing
        ' The wrapper is unwrapped to its native range because Excel cannot take the .NET wrapper
        ' as an argument.
        If relativeTo IsNot Nothing Then nativeRelativeTo = relativeTo.NativeObject
        Return COMObject.ConvertFormula(formula, fromReferenceStyle, MissingHelper.Resolve(toReferenceStyle, CType(0, xlReferenceStyle)), MissingHelper.Resolve(toAbsolute, CType(0, xlReferenceType)), MissingHelper.Resolve(nativeRelativeTo))
    End Function

    Public Function CreateArgument(value As Object) As IArgument Implements IApplication.CreateArgument
        Return New Argument(value)
    End Function

    Public Function CreateArgumentCollection(values As IEnumerable(Of Object)) As List(Of IArgument) Implements IApplication.CreateArgumentCollection
        ' Only strings starting with "=" go through ResolveUserValue. For example, "=1+2" becomes
        ' an Argument holding 3, while "abc", 5 or Nothing are wrapped unchanged. A Nothing
        ' sequence throws.
        Return values.Select(Function(value) CType(New Argument(If(TypeOf value Is String AndAlso CStr(value).StartsWith("="), ResolveUserValue(value, Nothing), value)), IArgument)).ToList()
    End Function

    Public Property CutCopyMode As Object Implements IApplication.CutCopyMode
        Get
            Return COMObject.CutCopyMode
        End Get
        Set(value As Object)
            COMObject.CutCopyMode = value
        End Set
    End Property

    Public Property Cursor As xlMousePointer Implements IApplication.Cursor
        Get
            Return CType(COMObject.Cursor, xlMousePointer)
        End Get
        Set(value As xlMousePointer)
            COMObject.Cursor = value
        End Set
    End Property

    Public ReadOnly Property Dialogs As IDialogs Implements IApplication.Dialogs
        Get
            Return GetChildObject(Of Dialogs)(COMObject.Dialogs)
        End Get
    End Property

    Public Property DisplayAlerts As Boolean Implements IApplication.DisplayAlerts
        Get
            Return COMObject.DisplayAlerts
        End Get
        Set(value As Boolean)
            COMObject.DisplayAlerts = value
        End Set
    End Property

    Public Property DisplayStatusBar As Boolean Implements IApplication.DisplayStatusBar
        Get
            Return COMObject.DisplayStatusBar
        End Get
        Set(value As Boolean)
            COMObject.DisplayStatusBar = value
        End Set
    End Property

    Public Property EditDirectlyInCell As Boolean Implements IApplication.EditDirectlyInCell
        Get
            Return COMObject.EditDirectlyInCell
        End Get
        Set(value As Boolean)
            COMObject.EditDirectlyInCell = value
        End Set
    End Property

    Public Property EnableEvents As Boolean Implements IApplication.EnableEvents
        Get
            Return COMObject.EnableEvents
        End Get
        Set(value As Boolean)
            COMObject.EnableEvents = value
        End Set
    End Property

    Public ReadOnly Property [Error] As IError Implements IApplication.Error
        Get
            ' A new Error object is built on every read.
            Return New [Error]
        End Get
    End Property

    ''' <summary>
    ''' A result that is a range comes back as an IRange; values and error codes as they are.
    ''' </summary>
    Public Function Evaluate(text As String) As Object Implements IApplication.Evaluate
        ' Excel returns a range COM object for a reference and a plain value otherwise. For
        ' example, "A1:B2" comes back wrapped as an IRange, while "1+1" returns 2.
        Dim evaluated As Object = COMObject.Evaluate(text)
        If TypeName(evaluated) = "Range" Then
            ' Only a result whose COM type name is "Range" is wrapped. Names that evaluate to
            ' arrays or numbers pass through as they are.
            Return GetChildObject(Of Range)(evaluated)
        End If
        Return evaluated
    End Function

    Public Function GetExcelObject(userValue As String) As Object Implements IApplication.GetExcelObject
        Return Evaluate(userValue)
    End Function

    Public Function GetExcelObjects(userValues() As String) As Object() Implements IApplication.GetExcelObjects
        ' Evaluates each string in turn and keeps the input order. An empty array gives an empty
        ' array.
        Return userValues.Select(Function(userValue) GetExcelObject(userValue)).ToArray()
    End Function

    ''' <summary>
    ''' A reference or a formula is resolved to its value; text that does not evaluate stays as
    ''' the user gave it.
    ''' </summary>
    Public Function ResolveUserValue(value As Object, dataType As DataType) As Object Implements IApplication.ResolveUserValue
        ' Non-strings, including Nothing, are returned untouched. Only text is evaluated.
        If Not TypeOf value Is String Then Return value
        Dim resolved As Object = Evaluate(CStr(value))
        ' A reference is replaced by its contents. For example, "A1" holding 5 yields 5, and a
        ' multi-cell reference yields its array of values.
        If TypeOf resolved Is IRange Then resolved = CType(resolved, IRange).Value
        ' Text that does not evaluate comes back as an error code. For example, "hello" fails
        ' IsError's check and is returned as "hello" instead of the code.
        If IsError(resolved) Then Return value
        Return resolved
    End Function

    Public Sub [GoTo](Optional reference As Object = Nothing, Optional scroll As Boolean = False) Implements IApplication.GoTo
        ' A wrapped range is unwrapped before being passed to Excel. Other references, such as an
        ' address string, go through as given.
        If TypeOf reference Is IRange Then reference = CType(reference, IRange).NativeObject
        COMObject.Goto(MissingHelper.Resolve(reference), scroll)
    End Sub

    Public ReadOnly Property Hwnd As Integer Implements IApplication.Hwnd
        Get
            Return COMObject.Hwnd
        End Get
    End Property

    Public Function InputBox(prompt As String, Optional [default] As String = "") As Object Implements IApplication.InputBox
        ' Type 8 asks Excel for a range, which callers take as an IRange; a cancel gives False.
        Dim result = COMObject.InputBox(prompt, System.Reflection.Missing.Value, [default], System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, 8)
        ' A Boolean result is returned as is. Any other result is treated as a range COM object
        ' and wrapped.
        If TypeOf result Is Boolean Then Return result
        Return GetChildObject(Of Range)(result)
    End Function

    Public Property Interactive As Boolean Implements IApplication.Interactive
        Get
            Return COMObject.Interactive
        End Get
        Set(value As Boolean)
            COMObject.Interactive = value
        End Set
    End Property

    Public ReadOnly Property International(index As XlApplicationInternational) As Object Implements IApplication.International
        Get
            ' The index is passed through to Excel, and the result type depends on which setting
            ' is asked for.
            Return COMObject.International(index)
        End Get
    End Property

    Public Function Intersect(Arg1 As IRange, Arg2 As IRange, Optional Arg3 As IRange = Nothing, Optional Arg4 As IRange = Nothing, Optional Arg5 As IRange = Nothing, Optional Arg6 As IRange = Nothing, Optional Arg7 As IRange = Nothing, Optional Arg8 As IRange = Nothing, Optional Arg9 As IRange = Nothing, Optional Arg10 As IRange = Nothing, Optional Arg11 As IRange = Nothing, Optional Arg12 As IRange = Nothing, Optional Arg13 As IRange = Nothing, Optional Arg14 As IRange = Nothing, Optional Arg15 As IRange = Nothing, Optional Arg16 As IRange = Nothing, Optional Arg17 As IRange = Nothing, Optional Arg18 As IRange = Nothing, Optional Arg19 As IRange = Nothing, Optional Arg20 As IRange = Nothing, Optional Arg21 As IRange = Nothing, Optional Arg22 As IRange = Nothing, Optional Arg23 As IRange = Nothing, Optional Arg24 As IRange = Nothing, Optional Arg25 As IRange = Nothing, Optional Arg26 As IRange = Nothing, Optional Arg27 As IRange = Nothing, Optional Arg28 As IRange = Nothing, Optional Arg29 As IRange = Nothing, Optional Arg30 As IRange = Nothing) As IRange Implements IApplication.Intersect
        ' Excel takes the ranges as separate arguments; those left out go as missing.
        Dim natives = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10}.
            Select(Function(r) If(r Is Nothing, System.Reflection.Missing.Value, r.NativeObject)).ToArray()
        ' With more than ten ranges, Intersect recurses. For 25 ranges, the first ten are reduced
        ' to one result. That result and ranges 11 to 25 (16 in all) still exceed ten, so they
        ' recurse again: ranges 11 to 19 join the result, leaving it plus ranges 20 to 25. That
        ' final group of seven goes to Excel in one call.
        If {Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30}.Any(Function(r) r IsNot Nothing) Then
            ' Beyond ten ranges the intersection is taken in steps.
            Dim first As IRange = Intersect(Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10)
            ' Once an intermediate intersection is empty, the whole result is empty, so the later
            ' ranges are not sent.
            If first Is Nothing Then Return Nothing
            Return Intersect(first, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30)
        End If
        ' Ten positional arguments are always sent, with absent ones as Missing. Excel returns
        ' Nothing when the ranges share no cell.
        Dim result As Object = COMObject.Intersect(natives(0), natives(1), natives(2), natives(3), natives(4), natives(5), natives(6), natives(7), natives(8), natives(9))
        If result Is Nothing Then Return Nothing
        Return GetChildObject(Of Range)(result)
    End Function

    Public Function IsEmpty(range As IRange) As Boolean Implements IApplication.IsEmpty
        ' A missing range counts as empty.
        If range Is Nothing Then Return True
        Dim value As Object = range.Value
        ' A multi-cell range's Value is an array. It is empty only if every cell is Nothing or "".
        ' A 0, False or an error code makes it non-empty.
        If TypeOf value Is Array Then
            Return CType(value, Array).Cast(Of Object)().All(Function(v) v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = String.Empty))
        End If
        Return value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = String.Empty)
    End Function

    ''' <summary>
    ''' Excel hands cell errors over COM as Int32 codes 0x800A0000 plus the error number
    ''' (xlErrDiv0 2007 ... xlErrNA 2042); ExcelConstants values count too.
    ''' </summary>
    Public Function IsError(errorObject As Object) As Boolean Implements IApplication.IsError
        ' These two wrapper types count as errors without any further check.
        If TypeOf errorObject Is ExcelConstants OrElse TypeOf errorObject Is ErrorWrapper Then Return True
        If TypeOf errorObject Is Integer Then
            ' &H800A0000 is an Integer literal, so CLng makes it negative. For example, the
            ' #DIV/0! code -2146826281 minus -2146828288 gives 2007, which lies in 2000..2050. An
            ' ordinary cell integer gives a number far outside that range.
            Dim number As Long = CLng(errorObject) - CLng(&H800A0000)
            Return number >= 2000 AndAlso number <= 2050
        End If
        ' All other types, including Long, Double and String, are not errors here.
        Return False
    End Function

    ''' <summary>
    ''' The object model gives no sign of Excel's function wizard being open, so none is reported.
    ''' </summary>
    Public Function IsInFunctionWizard() As Boolean Implements IApplication.IsInFunctionWizard
        Return False
    End Function

    Public ReadOnly Property MailSystem As xlMailSystem Implements IApplication.MailSystem
        Get
            Return CType(COMObject.MailSystem, xlMailSystem)
        End Get
    End Property

    Public ReadOnly Property Missing As IMissing Implements IApplication.Missing
        Get
            ' A new Missing object is built on each read.
            Return New Missing
        End Get
    End Property

    Public ReadOnly Property MultiThreadedCalculation As IMultiThreadedCalculation Implements IApplication.MultiThreadedCalculation
        Get
            Return GetChildObject(Of MultiThreadedCalculation)(COMObject.MultiThreadedCalculation)
        End Get
    End Property

    Public Sub OnTime(EarliestTime As Date, Procedure As String, Optional LatestTime As Date = Nothing, Optional Schedule As Boolean = True) Implements IApplication.OnTime
        ' A LatestTime left at Nothing equals Date.MinValue. It is passed through
        ' MissingHelper.Resolve together with that default.
        COMObject.OnTime(EarliestTime, Procedure, MissingHelper.Resolve(LatestTime, Date.MinValue), Schedule)
    End Sub

    Public ReadOnly Property Parent As Object Implements IApplication.Parent
        Get
            Return COMObject.Parent
        End Get
    End Property

    Public Sub Quit() Implements IApplication.Quit
        ' The flag is set before Quit so that handlers the host fires while quitting, such as
        ' WorkbookBeforeClose, already read Quitting as True.
        _quitting = True
        COMObject.Quit()
    End Sub

    Public ReadOnly Property Quitting As Boolean Implements IApplication.Quitting
        Get
            Return _quitting
        End Get
    End Property

    Public Function Range(cell1 As IRange, Optional cell2 As IRange = Nothing) As IRange Implements IApplication.Range
        Dim cell2Native As Object = Nothing
        ' When cell2 is absent, Nothing goes through MissingHelper.Resolve. cell1 must not be
        ' Nothing, because its NativeObject is read directly.
        If cell2 IsNot Nothing Then cell2Native = cell2.NativeObject
        Return GetChildObject(Of Range)(COMObject.Range(cell1.NativeObject, MissingHelper.Resolve(cell2Native)))
    End Function

    Public Function Range(Address As String) As IRange Implements IApplication.Range
        ' Excel resolves the address, so an unqualified one refers to the active sheet.
        Return GetChildObject(Of Range)(COMObject.Range(Address))
    End Function

    Public ReadOnly Property Ready As Boolean Implements IApplication.Ready
        Get
            Return COMObject.Ready
        End Get
    End Property

    ''' <summary>
    ''' Macros are called by name, as Excel's Run takes them; arguments left out go as missing.
    ''' </summary>
    Public Function Run(Optional Macro As Object = Nothing, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Object Implements IApplication.Run
        ' Wrapped ranges are unwrapped to native objects because the macro receives COM values.
        ' Every other argument goes through MissingHelper.Resolve.
        Dim args = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30}.
            Select(Function(a) If(TypeOf a Is IRange, CType(a, IRange).NativeObject, MissingHelper.Resolve(a))).ToArray()
        ' All thirty positional arguments are always sent, so the macro's own optional parameters
        ' see the resolved values.
        Return COMObject.Run(Macro, args(0), args(1), args(2), args(3), args(4), args(5), args(6), args(7), args(8), args(9), args(10), args(11), args(12), args(13), args(14), args(15), args(16), args(17), args(18), args(19), args(20), args(21), args(22), args(23), args(24), args(25), args(26), args(27), args(28), args(29))
    End Function

    Public Property ScreenUpdating As Boolean Implements IApplication.ScreenUpdating
        Get
            Return COMObject.ScreenUpdating
        End Get
        Set(value As Boolean)
            COMObject.ScreenUpdating = value
        End Set
    End Property

    ''' <summary>
    ''' A selected range comes back as an IRange; a chart or shape selection as the host gives it.
    ''' </summary>
    Public ReadOnly Property Selection As Object Implements IApplication.Selection
        Get
            Dim selected As Object = COMObject.Selection
            ' Nothing, or any selection whose COM type name is not "Range", is returned unwrapped.
            If selected IsNot Nothing AndAlso TypeName(selected) = "Range" Then
                Return GetChildObject(Of Range)(selected)
            End If
            Return selected
        End Get
    End Property

    ''' <summary>
    ''' Excel's error indicators in cells (background error checking).
    ''' </summary>
    Public Property ShowErrors As Boolean Implements IApplication.ShowErrors
        Get
            ' This reads and writes Excel's BackgroundChecking option, so a change applies to the
            ' whole host, not one workbook.
            Return COMObject.ErrorCheckingOptions.BackgroundChecking
        End Get
        Set(value As Boolean)
            COMObject.ErrorCheckingOptions.BackgroundChecking = value
        End Set
    End Property

    Public ReadOnly Property ShowPleaseWait As Boolean Implements IApplication.ShowPleaseWait
        Get
            ' A constant: this wrapper never reports the wait state.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Excel holds False while it shows its own status text; that reads as an empty string, and
    ''' setting an empty string hands the status bar back to Excel.
    ''' </summary>
    Public Property StatusBar As String Implements IApplication.StatusBar
        Get
            Dim text As Object = COMObject.StatusBar
            If TypeOf text Is String Then Return CStr(text)
            Return String.Empty
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                COMObject.StatusBar = False
            Else
                COMObject.StatusBar = value
            End If
        End Set
    End Property

    Public Function Transpose(values As IEnumerable) As IEnumerable Implements IApplication.Transpose
        Dim source As Object = values
        ' A non-array sequence is copied to an object array, since the late-bound call needs an
        ' array to marshal. For example, a List holding 1, 2, 3 becomes a three-element array,
        ' which Excel transposes into a column.
        If Not TypeOf values Is Array Then source = values.Cast(Of Object)().ToArray()
        Return COMObject.WorksheetFunction.Transpose(source)
    End Function

    Public Function Union(arg1 As IRange, arg2 As IRange) As IRange Implements IApplication.Union
        ' Both ranges must be non-Nothing, since their NativeObject is read before the call.
        Return GetChildObject(Of Range)(COMObject.Union(arg1.NativeObject, arg2.NativeObject))
    End Function

    Public ReadOnly Property Version As String Implements IApplication.Version
        Get
            Return CStr(COMObject.Version)
        End Get
    End Property

    Public ReadOnly Property Windows As IWindows Implements IApplication.Windows
        Get
            Return GetChildObject(Of Windows)(COMObject.Windows)
        End Get
    End Property

    Public ReadOnly Property Workbooks As IWorkbooks Implements IApplication.Workbooks
        Get
            Return GetChildObject(Of Workbooks)(COMObject.Workbooks)
        End Get
    End Property

    Public Overloads Function Clone() As IApplication Implements IApplication.Clone
        ' The result of the base Clone is cast to Application. The cast throws if the base returns
        ' any other type.
        Return CType(MyBase.Clone(), Application)
    End Function

#End Region

End Class
