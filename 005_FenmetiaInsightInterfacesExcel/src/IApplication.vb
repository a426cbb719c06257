' Declares the application wrapper through which callers reach the active cell, sheet, workbook
' and window, the collections, calculation and screen settings, and the host's events. Most
' members return other wrapper interfaces rather than interop objects, while OriginalApplication,
' Selection, Parent and a few helpers stay typed Object. Events come in two forms: ordinary Event
' declarations for WithEvents handlers, and Hook_/Unhook_ methods that take handler objects. The
' interop namespace is imported only when NET_5 is undefined, so under NET_5 the xl enum names
' used here must resolve without it.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

''' <summary>
''' Through IExcelObject it also carries Dispose, an Application property and the Object-returning
''' ICloneable.Clone; the typed Clone at the end spares callers a cast.
''' </summary>
Public Interface IApplication
    Inherits IExcelObject

    ReadOnly Property ActiveCell() As IRange

    ReadOnly Property ActiveSheet() As IWorksheet

    ReadOnly Property ActiveWorkbook() As IWorkbook

    ReadOnly Property ActiveWindow() As IWindow

    ReadOnly Property AutoCorrect() As IAutoCorrect

    ReadOnly Property Build() As String

    Sub Calculate()

    Sub CalculateFull()

    Property Calculation() As CalculationMode

    ReadOnly Property CalculationState() As xlCalculationState

    Function Caller() As IRange

    Property Caption() As String

    ''' <summary>
    ''' Cells is the default property, so app(2, 3) means app.Cells(2, 3), with row 2 and column 3.
    ''' </summary>
    Default ReadOnly Property Cells(ByVal rowIndex As Integer, ByVal colIndex As Integer) As IRange

    ReadOnly Property COMAddins() As ICOMAddins

    ReadOnly Property CommandBars() As ICommandBars

    ''' <summary>
    ''' Both optional enum arguments default to the enum's zero value via CType, because Optional
    ''' defaults must be constants; an implementation cannot tell an omitted argument from one
    ''' passed as zero.
    ''' </summary>
    Function ConvertFormula(ByVal formula As Object, ByVal fromReferenceStyle As xlReferenceStyle, Optional ByVal toReferenceStyle As xlReferenceStyle = CType(0, xlReferenceStyle), Optional ByVal toAbsolute As xlReferenceType = CType(0, xlReferenceType), Optional ByVal relativeTo As IRange = Nothing) As Object

    Function CreateArgument(ByVal value As Object) As IArgument

    ''' <summary>
    ''' Returns a mutable List rather than an IEnumerable, so callers may add to or reorder the
    ''' arguments before passing them on.
    ''' </summary>
    Function CreateArgumentCollection(ByVal values As IEnumerable(Of Object)) As List(Of IArgument)

    Property CutCopyMode() As Object

    Property Cursor() As xlMousePointer

    ReadOnly Property Dialogs() As IDialogs

    Property DisplayAlerts() As Boolean

    Property DisplayStatusBar() As Boolean

    Property EditDirectlyInCell() As Boolean

    Property EnableEvents() As Boolean

    ''' <summary>
    ''' The brackets are needed because Error is a Visual Basic keyword; GoTo and Default below are
    ''' bracketed for the same reason.
    ''' </summary>
    ReadOnly Property [Error]() As IError

    Function Evaluate(ByVal text As String) As Object

    Function GetExcelObject(ByVal userValue As String) As Object

    Function GetExcelObjects(ByVal userValues() As String) As Object()

    Sub [GoTo](Optional ByVal reference As Object = Nothing, Optional ByVal scroll As Boolean = False)

    ReadOnly Property Hwnd() As Integer

    ''' <summary>
    ''' The host's own application object, which this one wraps.
    ''' </summary>
    ReadOnly Property OriginalApplication() As Object

    ''' <summary>
    ''' Converts a value the user typed or a cell holds into the value a parameter of the given data
    ''' type takes.
    ''' </summary>
    Function ResolveUserValue(ByVal value As Object, ByVal dataType As DataType) As Object

    Function InputBox(ByVal prompt As String, Optional ByVal [default] As String = "") As Object

    Property Interactive() As Boolean

    ReadOnly Property International(ByVal index As XlApplicationInternational) As Object

    ''' <summary>
    ''' Arg1 and Arg2 are required and Arg3 to Arg30 default to Nothing, so up to 30 ranges can be
    ''' intersected; Union below takes exactly two.
    ''' </summary>
    Function Intersect(ByVal Arg1 As IRange, ByVal Arg2 As IRange, Optional ByVal Arg3 As IRange = Nothing, Optional ByVal Arg4 As IRange = Nothing, Optional ByVal Arg5 As IRange = Nothing, Optional ByVal Arg6 As IRange = Nothing, Optional ByVal Arg7 As IRange = Nothing, Optional ByVal Arg8 As IRange = Nothing, Optional ByVal Arg9 As IRange = Nothing, Optional ByVal Arg10 As IRange = Nothing, Optional ByVal Arg11 As IRange = Nothing, Optional ByVal Arg12 As IRange = Nothing, Optional ByVal Arg13 As IRange = Nothing, Optional ByVal Arg14 As IRange = Nothing, Optional ByVal Arg15 As IRange = Nothing, Optional ByVal Arg16 As IRange = Nothing, Optional ByVal Arg17 As IRange = Nothing, Optional ByVal Arg18 As IRange = Nothing, Optional ByVal Arg19 As IRange = Nothing, Optional ByVal Arg20 As IRange = Nothing, Optional ByVal Arg21 As IRange = Nothing, Optional ByVal Arg22 As IRange = Nothing, Optional ByVal Arg23 As IRange = Nothing, Optional ByVal Arg24 As IRange = Nothing, Optional ByVal Arg25 As IRange = Nothing, Optional ByVal Arg26 As IRange = Nothing, Optional ByVal Arg27 As IRange = Nothing, Optional ByVal Arg28 As IRange = Nothing, Optional ByVal Arg29 As IRange = Nothing, Optional ByVal Arg30 As IRange = Nothing) As IRange

    Function IsEmpty(ByVal range As IRange) As Boolean

    Function IsError(ByVal errorObject As Object) As Boolean

    Function IsInFunctionWizard() As Boolean

    ReadOnly Property MailSystem() As xlMailSystem

    ReadOnly Property Missing() As IMissing

    ''' <summary>
    ''' LatestTime defaults to Nothing, which for a Date is the default Date value, so an omitted
    ''' LatestTime cannot be told apart from one explicitly set to that value.
    ''' </summary>
    Sub OnTime(ByVal EarliestTime As Date, ByVal Procedure As String, Optional ByVal LatestTime As Date = Nothing, Optional ByVal Schedule As Boolean = True)

    ReadOnly Property Parent() As Object

    Sub Quit()

    ''' <summary>
    ''' Two overloads: one takes one or two IRange corners, with cell2 defaulting to Nothing, and
    ''' the other takes an address string.
    ''' </summary>
    Function Range(ByVal cell1 As IRange, Optional ByVal cell2 As IRange = Nothing) As IRange

    Function Range(ByVal Address As String) As IRange

    ReadOnly Property Ready() As Boolean

    ''' <summary>
    ''' Macro and all 30 arguments are optional and default to Nothing; unused trailing slots are
    ''' simply left as Nothing.
    ''' </summary>
    Function Run(Optional ByVal Macro As Object = Nothing, Optional ByVal Arg1 As Object = Nothing, Optional ByVal Arg2 As Object = Nothing, Optional ByVal Arg3 As Object = Nothing, Optional ByVal Arg4 As Object = Nothing, Optional ByVal Arg5 As Object = Nothing, Optional ByVal Arg6 As Object = Nothing, Optional ByVal Arg7 As Object = Nothing, Optional ByVal Arg8 As Object = Nothing, Optional ByVal Arg9 As Object = Nothing, Optional ByVal Arg10 As Object = Nothing, Optional ByVal Arg11 As Object = Nothing, Optional ByVal Arg12 As Object = Nothing, Optional ByVal Arg13 As Object = Nothing, Optional ByVal Arg14 As Object = Nothing, Optional ByVal Arg15 As Object = Nothing, Optional ByVal Arg16 As Object = Nothing, Optional ByVal Arg17 As Object = Nothing, Optional ByVal Arg18 As Object = Nothing, Optional ByVal Arg19 As Object = Nothing, Optional ByVal Arg20 As Object = Nothing, Optional ByVal Arg21 As Object = Nothing, Optional ByVal Arg22 As Object = Nothing, Optional ByVal Arg23 As Object = Nothing, Optional ByVal Arg24 As Object = Nothing, Optional ByVal Arg25 As Object = Nothing, Optional ByVal Arg26 As Object = Nothing, Optional ByVal Arg27 As Object = Nothing, Optional ByVal Arg28 As Object = Nothing, Optional ByVal Arg29 As Object = Nothing, Optional ByVal Arg30 As Object = Nothing) As Object

    ReadOnly Property MultiThreadedCalculation() As IMultiThreadedCalculation


    ReadOnly Property Quitting() As Boolean

    Property ScreenUpdating() As Boolean

    ReadOnly Property Selection() As Object

    Property ShowErrors() As Boolean

    ReadOnly Property ShowPleaseWait() As Boolean

    Property StatusBar() As String

    ''' <summary>
    ''' Uses the non-generic IEnumerable in both directions, so elements go in and come out as
    ''' Object.
    ''' </summary>
    Function Transpose(ByVal values As System.Collections.IEnumerable) As System.Collections.IEnumerable

    Function Union(ByVal arg1 As IRange, ByVal arg2 As IRange) As IRange

    ReadOnly Property Version() As String

    ReadOnly Property Windows() As IWindows

    ReadOnly Property Workbooks() As IWorkbooks

    'CALL-BACK INTERFACES

    Event SheetActivate(ByVal Sh As IWorksheet)

    ''' <summary>
    ''' Cancel is ByRef, so a handler's assignment is visible to whoever raised the event once the
    ''' handlers return.
    ''' </summary>
    Event SheetBeforeDoubleClick(ByVal Sh As IWorksheet, ByVal Target As IRange, ByRef Cancel As Boolean)

    Event SheetBeforeRightClick(ByVal Sh As IWorksheet, ByVal Target As IRange, ByRef Cancel As Boolean)

    Event SheetChange(ByVal Sh As IWorksheet, ByVal Target As IRange)

    Event SheetDeactivate(ByVal Sh As IWorksheet)

    Event WorkbookOpen(ByVal Wb As IWorkbook)

    Event WorkbookNewSheet(ByVal Wb As IWorkbook, ByVal Sh As IWorksheet)

    Event SheetSelectionChange(ByVal Sh As IWorksheet, ByVal Target As IRange)

    Event WorkbookBeforeClose(ByVal Wb As IWorkbook, ByRef Cancel As Boolean)

    ''' <summary>
    ''' SaveAsUI is ByVal, so a handler's change to it is not seen by the raiser; only Cancel flows
    ''' back.
    ''' </summary>
    Event WorkbookBeforeSave(ByVal Wb As IWorkbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)

    Event AfterCalculate()

    Event SheetPivotTableUpdate(ByVal Sh As IWorksheet, ByVal Target As IPivotTable)

    Event WorkbookActivate(ByVal Wb As IWorkbook)

    ''' <summary>
    ''' The window events pass both the workbook and its window; their Hook_ counterparts below take
    ''' an IAppEventHandler instead.
    ''' </summary>
    Event WindowActivate(ByVal Wb As IWorkbook, ByVal Wn As IWindow)

    Event WindowDeactivate(ByVal Wb As IWorkbook, ByVal Wn As IWindow)

    ''' <summary>
    ''' Adds and removes a handler for window activation, without a WithEvents field.
    ''' </summary>
    Sub Hook_WindowActivate(ByVal handler As IAppEventHandler)

    Sub Unhook_WindowActivate(ByVal handler As IAppEventHandler)

    Sub Hook_WindowDeactivate(ByVal handler As IAppEventHandler)

    Sub Unhook_WindowDeactivate(ByVal handler As IAppEventHandler)

    ''' <summary>
    ''' Adds and removes a handler for the deactivation of any workbook.
    ''' </summary>
    Sub Hook_WorkbookDeactivate(ByVal handler As IWorkbookEventHandler)

    ''' <summary>
    ''' The workbook-deactivate pair takes IWorkbookEventHandler, a different handler type from the
    ''' window pairs, and has no matching Event declaration above.
    ''' </summary>
    Sub Unhook_WorkbookDeactivate(ByVal handler As IWorkbookEventHandler)



    Function Clone() As IApplication

End Interface
