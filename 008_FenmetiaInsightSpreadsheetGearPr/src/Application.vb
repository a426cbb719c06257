Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The formula engine: a workbook set of its own in which formula text is evaluated outside the
''' host. The configured add-in functions are registered on the set as engine functions, so
''' formulas that call them are evaluated too. Host members (windows, menus, dialogs, macros)
''' have no counterpart here and throw NotImplementedException.
''' </summary>
Public Class Application
    Inherits ExcelObject
    Implements IApplication

    ''' <summary>
    ''' Excel hands a cell error to callers as an Int32, 0x800A0000 plus the error number; errors
    ''' of this engine are given the same way.
    ''' </summary>
    Private Shared ReadOnly ErrorBase As Integer = CInt(&H800A0000)

    ''' <summary>
    ''' Every workbook, sheet and range this class hands out comes from this one set. Every
    ''' evaluation and function registration also goes through it. Clones are given the same set, so
    ''' they see the same workbooks and the same registered functions.
    ''' </summary>
    Private ReadOnly _workbookSet As SpreadsheetGear.IWorkbookSet
    ''' <summary>
    ''' The mode is only stored and read back. Calculate, CalculateFull and Evaluate run the same
    ''' way whatever it holds.
    ''' </summary>
    Private _calculation As CalculationMode = CalculationMode.Automatic

    ''' <summary>
    ''' A new workbook set with one workbook to evaluate in.
    ''' </summary>
    Public Sub New()
        ' Chaining to the other constructor first gives the null check and the field assignment.
        ' Adding a workbook afterwards means ActiveWorkbook, ActiveSheet, Cells and Range have
        ' something to return from the start.
        Me.New(SpreadsheetGear.Factory.GetWorkbookSet())
        _workbookSet.Workbooks.Add()
    End Sub

    ''' <summary>
    ''' An injected set gets no workbook here. Until it has an active one, ActiveWorkbook and
    ''' ActiveSheet return Nothing. Evaluate is the only member that adds a workbook on demand.
    ''' </summary>
    Public Sub New(ByVal workbookSet As SpreadsheetGear.IWorkbookSet)
        If workbookSet Is Nothing Then Throw New ArgumentNullException("workbookSet")
        _workbookSet = workbookSet
    End Sub

    ''' <summary>
    ''' Returning itself means code that climbs from any wrapped object to its Application stops
    ''' here, not at a host.
    ''' </summary>
    Public Overrides ReadOnly Property Application As IApplication
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the interface member, so both Clone paths give the same kind of object.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return IApplication_Clone()
    End Function

    Private Function IApplication_Clone() As IApplication Implements IApplication.Clone
        ' The new instance wraps the same set, so it has the same workbooks and registered
        ' functions. Its calculation mode starts again at Automatic, because _calculation is not
        ' passed on.
        Return New Application(_workbookSet)
    End Function

#Region " Workbooks, sheets and ranges "

    ''' <summary>
    ''' Activating the engine workbook changes what ActiveWorkbook, ActiveSheet, Cells, Range and
    ''' Evaluate work on. They all read the set's active workbook at each call.
    ''' </summary>
    Friend Sub SetActiveWorkbook(ByVal workbook As SpreadsheetGear.IWorkbook)
        workbook.Activate()
    End Sub

    Public ReadOnly Property ActiveWorkbook As IWorkbook Implements IApplication.ActiveWorkbook
        Get
            If _workbookSet.ActiveWorkbook Is Nothing Then Return Nothing
            ' Each read builds a new Workbook wrapper around the engine's active workbook. Nothing
            ' is cached between calls.
            Return New Workbook(_workbookSet.ActiveWorkbook)
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As IWorksheet Implements IApplication.ActiveSheet
        Get
            If _workbookSet.ActiveWorkbook Is Nothing Then Return Nothing
            ' DirectCast requires the active sheet to be a worksheet. Any other kind of sheet
            ' raises InvalidCastException here, not Nothing.
            Return New Worksheet(DirectCast(_workbookSet.ActiveWorkbook.ActiveSheet, SpreadsheetGear.IWorksheet))
        End Get
    End Property

    Public ReadOnly Property Workbooks As IWorkbooks Implements IApplication.Workbooks
        Get
            Return New Workbooks(_workbookSet.Workbooks)
        End Get
    End Property

    Default Public ReadOnly Property Cells(rowIndex As Integer, colIndex As Integer) As IRange Implements IApplication.Cells
        Get
            ' This goes through ActiveSheet, so it needs an active workbook. With none,
            ' ActiveSheet is Nothing and the call fails with a NullReferenceException.
            Return ActiveSheet.Cells(rowIndex, colIndex)
        End Get
    End Property

    Public Function Range(address As String) As IRange Implements IApplication.Range
        ' Same precondition as Cells: the address is read against the active sheet of the active
        ' workbook.
        Return ActiveSheet.Range(address)
    End Function

    ''' <summary>
    ''' The rectangle from the first cell of cell1 to the last cell of cell2.
    ''' </summary>
    Public Function Range(cell1 As IRange, Optional cell2 As IRange = Nothing) As IRange Implements IApplication.Range
        ' With no second cell, cell1 is returned itself, not a copy.
        If cell2 Is Nothing Then Return cell1
        ' Both arguments must be this engine's Range, or DirectCast throws. The sheet is taken
        ' from cell1 only, so cell2's coordinates are applied on cell1's sheet.
        Dim sheet = DirectCast(cell1, Range).SpreadsheetGearRange.Worksheet
        ' Row and Column are 1-based, while the engine's Cells takes 0-based first and last
        ' indices, hence the minus one. For example, B2:C3 and A5 give rows 2 to 5 and columns 1
        ' to 3. The call is Cells(1, 0, 4, 2), which is A2:C5.
        Return New Range(sheet.Cells(Math.Min(cell1.Row, cell2.Row) - 1, Math.Min(cell1.Column, cell2.Column) - 1,
                                     Math.Max(cell1.RowLast, cell2.RowLast) - 1, Math.Max(cell1.ColumnLast, cell2.ColumnLast) - 1))
    End Function

    ''' <summary>
    ''' The cells all the given ranges share, or Nothing when they share none.
    ''' </summary>
    Public Function Intersect(Arg1 As IRange, Arg2 As IRange, Optional Arg3 As IRange = Nothing, Optional Arg4 As IRange = Nothing, Optional Arg5 As IRange = Nothing, Optional Arg6 As IRange = Nothing, Optional Arg7 As IRange = Nothing, Optional Arg8 As IRange = Nothing, Optional Arg9 As IRange = Nothing, Optional Arg10 As IRange = Nothing, Optional Arg11 As IRange = Nothing, Optional Arg12 As IRange = Nothing, Optional Arg13 As IRange = Nothing, Optional Arg14 As IRange = Nothing, Optional Arg15 As IRange = Nothing, Optional Arg16 As IRange = Nothing, Optional Arg17 As IRange = Nothing, Optional Arg18 As IRange = Nothing, Optional Arg19 As IRange = Nothing, Optional Arg20 As IRange = Nothing, Optional Arg21 As IRange = Nothing, Optional Arg22 As IRange = Nothing, Optional Arg23 As IRange = Nothing, Optional Arg24 As IRange = Nothing, Optional Arg25 As IRange = Nothing, Optional Arg26 As IRange = Nothing, Optional Arg27 As IRange = Nothing, Optional Arg28 As IRange = Nothing, Optional Arg29 As IRange = Nothing, Optional Arg30 As IRange = Nothing) As IRange Implements IApplication.Intersect
        ' The running intersection starts as Arg1's engine range. Arg1 is required and must be
        ' this engine's Range.
        Dim result As SpreadsheetGear.IRange = DirectCast(Arg1, Range).SpreadsheetGearRange
        ' The remaining 29 slots are walked in order, and a Nothing slot is skipped. This lets
        ' callers leave gaps and pass only as many ranges as they have.
        For Each other In {Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30}
            If other Is Nothing Then Continue For
            ' Each step narrows the running result. For example, A1:C3 with B2:D4 gives B2:C3, and
            ' a later E5 then gives no overlap.
            result = result.Intersect(DirectCast(other, Range).SpreadsheetGearRange)
            ' The first empty overlap ends the loop. Later arguments cannot bring cells back, so
            ' the answer is already Nothing.
            If result Is Nothing Then Return Nothing
        Next
        Return New Range(result)
    End Function

    Public Function Union(arg1 As IRange, arg2 As IRange) As IRange Implements IApplication.Union
        ' Both ranges must be this engine's Range. The joining itself is done by Range.Union.
        Return DirectCast(arg1, Range).Union(DirectCast(arg2, Range))
    End Function

    Public Function IsEmpty(range As IRange) As Boolean Implements IApplication.IsEmpty
        ' A missing range counts as empty, so callers need not test for Nothing first.
        If range Is Nothing Then Return True
        Dim value As Object = range.Value
        If TypeOf value Is Array Then
            ' A multi-cell value is empty only when every element is Nothing or an empty string.
            ' For example, {Nothing, "", 0} is not empty because of the 0. False and error codes
            ' also count as content. An array with no elements counts as empty.
            Return CType(value, Array).Cast(Of Object)().All(Function(v) v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = String.Empty))
        End If
        ' A single cell follows the same rule. A cell holding a zero, a space or an error is not
        ' empty.
        Return value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = String.Empty)
    End Function

#End Region

#Region " Calculation "

    Public Sub Calculate() Implements IApplication.Calculate
        ' The whole workbook set is recalculated, not only the active workbook.
        _workbookSet.Calculate()
    End Sub

    Public Sub CalculateFull() Implements IApplication.CalculateFull
        ' Does the same as Calculate: the engine is given a single recalculation request for the
        ' whole set either way.
        _workbookSet.Calculate()
    End Sub

    Public Property Calculation As CalculationMode Implements IApplication.Calculation
        Get
            Return _calculation
        End Get
        Set(value As CalculationMode)
            ' Setting the mode has no effect on the engine; only later reads of this property see
            ' it.
            _calculation = value
        End Set
    End Property

    ''' <summary>
    ''' Evaluates formula text on the active sheet, with the configured functions available. An
    ''' error comes back as Excel gives it (see ErrorBase); a value still being fetched as #N/A.
    ''' </summary>
    Public Function Evaluate(text As String) As Object Implements IApplication.Evaluate
        ' Registration runs before every evaluation. Formulas therefore always see the function
        ' list FunctionManager holds at that moment.
        RegisterFunctions()
        ' A set created without a workbook, or left with none active, gets one here. This gives
        ' EvaluateValue an active sheet to run on.
        If _workbookSet.ActiveWorkbook Is Nothing Then _workbookSet.Workbooks.Add()
        ' TrimStart removes every leading equals sign, so "=SUM(1,2)" and "SUM(1,2)" both give 3,
        ' and "==1" is read as "1". Text of Nothing fails at TrimStart. An engine error value is
        ' turned into Excel's form before it is returned.
        Return ToExcelValue(_workbookSet.ActiveWorkbook.ActiveSheet.EvaluateValue(text.TrimStart("="c)))
    End Function

    ''' <summary>
    ''' Each configured function becomes an engine function of the same name; registering again
    ''' replaces the earlier one, so a reloaded configuration is picked up.
    ''' </summary>
    Private Sub RegisterFunctions()
        For Each [function] In FunctionManager.Functions
            ' Each GenericFunction is given this Application. When a formula calls a configured
            ' function, the call comes back here to build its arguments and to evaluate.
            _workbookSet.Add(New GenericFunction(Me, [function]))
        Next
    End Sub

    Friend Shared Function ToExcelValue(ByVal value As Object) As Object
        ' Anything that is not an engine error, including Nothing, arrays and numbers, is passed
        ' through unchanged.
        If Not TypeOf value Is SpreadsheetGear.ValueError Then Return value
        Select Case DirectCast(value, SpreadsheetGear.ValueError)
            ' Each engine error maps to ErrorBase plus the matching xlError number. For example, a
            ' division by zero comes back as ErrorBase + xlErrDiv0, the same boxed Int32 a host
            ' would give for #DIV/0!.
            Case SpreadsheetGear.ValueError.Null : Return ErrorBase + xlError.xlErrNull
            Case SpreadsheetGear.ValueError.Div0 : Return ErrorBase + xlError.xlErrDiv0
            Case SpreadsheetGear.ValueError.Value : Return ErrorBase + xlError.xlErrValue
            Case SpreadsheetGear.ValueError.Ref : Return ErrorBase + xlError.xlErrRef
            Case SpreadsheetGear.ValueError.Name : Return ErrorBase + xlError.xlErrName
            Case SpreadsheetGear.ValueError.Num : Return ErrorBase + xlError.xlErrNum
            ' Every other engine error, including one for a value still being fetched, becomes
            ' #N/A.
            Case Else : Return ErrorBase + xlError.xlErrNA
        End Select
    End Function

    Public Function IsError(errorObject As Object) As Boolean Implements IApplication.IsError
        ' Values already typed as an engine error, an xlError or an ExcelConstants count at once.
        ' For the last two this is any value of the enum, not only the error members.
        If TypeOf errorObject Is SpreadsheetGear.ValueError OrElse TypeOf errorObject Is xlError OrElse TypeOf errorObject Is ExcelConstants Then Return True
        If TypeOf errorObject Is Integer Then
            ' Subtracting in Long keeps this from overflowing when a large positive Integer minus
            ' the negative ErrorBase is out of Int32 range. An ordinary number such as 5 lands far
            ' outside the error span and gives False.
            Dim number As Long = CLng(errorObject) - ErrorBase
            ' Any code from xlErrNull through xlErrNA inclusive counts. A Long or Double holding
            ' the same bits never gets here and so counts as no error.
            Return number >= xlError.xlErrNull AndAlso number <= xlError.xlErrNA
        End If
        Return False
    End Function

    ''' <summary>
    ''' Text is evaluated as a formula; when that gives an error the text is kept as it is.
    ''' </summary>
    Public Function ResolveUserValue(value As Object, dataType As DataType) As Object Implements IApplication.ResolveUserValue
        ' Numbers, dates, booleans, ranges and Nothing are returned as given. Only text is tried
        ' as a formula.
        If Not TypeOf value Is String Then Return value
        Dim resolved As Object = Evaluate(CStr(value))
        ' Falling back to the text keeps plain words as words. For example, "1+2" gives 3, but
        ' "hello" evaluates to a #NAME? error, so "hello" is returned.
        If IsError(resolved) Then Return value
        Return resolved
    End Function

    Public Function GetExcelObject(userValue As String) As Object Implements IApplication.GetExcelObject
        ' Unlike ResolveUserValue there is no fallback here: an error is returned as its Excel
        ' code.
        Return Evaluate(userValue)
    End Function

    Public Function GetExcelObjects(userValues() As String) As Object() Implements IApplication.GetExcelObjects
        ' Each text is evaluated separately and in order, and each result keeps its position. A
        ' Nothing array throws from Select.
        Return userValues.Select(Function(v) GetExcelObject(v)).ToArray()
    End Function

    ''' <summary>
    ''' Rows become columns; a one-dimensional list becomes one column.
    ''' </summary>
    Public Function Transpose(values As IEnumerable) As IEnumerable Implements IApplication.Transpose
        Dim source = TryCast(values, Array)
        ' Only a two-dimensional array is transposed cell by cell. Any other enumerable, a
        ' one-dimensional array included, goes to the single-column path below.
        If source IsNot Nothing AndAlso source.Rank = 2 Then
            ' The result is always zero-based, whatever the source's bounds. A 2 by 3 source gives
            ' a 3 by 2 result.
            Dim result(source.GetLength(1) - 1, source.GetLength(0) - 1) As Object
            For r = 0 To source.GetLength(0) - 1
                For c = 0 To source.GetLength(1) - 1
                    ' Adding the lower bounds lets 1-based arrays, as Excel hands them over, be
                    ' read without shifting. Source (r, c) lands at result (c, r).
                    result(c, r) = source.GetValue(r + source.GetLowerBound(0), c + source.GetLowerBound(1))
                Next
            Next
            Return result
        End If
        ' The items are copied into a list first so their count is known before the array is
        ' sized.
        Dim items = values.Cast(Of Object)().ToList()
        ' An empty sequence gives an upper bound of minus one: an array with no rows and one
        ' column, not an error.
        Dim column(items.Count - 1, 0) As Object
        For i = 0 To items.Count - 1
            column(i, 0) = items(i)
        Next
        Return column
    End Function

#End Region

#Region " Arguments "

    Public Function CreateArgument(value As Object) As IArgument Implements IApplication.CreateArgument
        ' Every argument the engine hands to callers, whether from this member or the collection
        ' overloads, is built through this one factory.
        Return New Argument(value)
    End Function

    Public Function CreateArgumentCollection(values As IEnumerable(Of Object)) As List(Of IArgument) Implements IApplication.CreateArgumentCollection
        ' The order of the given values is kept, one argument per value.
        Return values.Select(Function(v) CreateArgument(v)).ToList()
    End Function

    ''' <summary>
    ''' The arguments of an engine function call; a left-out one is Missing, an error as Excel
    ''' gives it.
    ''' </summary>
    Friend Function CreateArgumentCollection(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments) As List(Of IArgument)
        Dim result As New List(Of IArgument)
        For i = 0 To arguments.Count - 1
            ' Evaluate(i) gives the argument's computed value, so a cell reference or a nested
            ' formula arrives already worked out.
            Dim value = arguments.Evaluate(i)
            ' A left-out or empty argument becomes Missing.Value, so configured functions can tell
            ' it from a real value. Engine errors are turned into Excel codes first, so IsError
            ' recognises them.
            result.Add(CreateArgument(If(value Is Nothing, System.Reflection.Missing.Value, ToExcelValue(value))))
        Next
        Return result
    End Function

#End Region

#Region " Engine facts "

    Public ReadOnly Property Version As String Implements IApplication.Version
        Get
            ' This is the version of the engine library's assembly, not of any host. Build repeats
            ' the same string.
            Return GetType(SpreadsheetGear.IWorkbookSet).Assembly.GetName().Version.ToString()
        End Get
    End Property

    Public ReadOnly Property Build As String Implements IApplication.Build
        Get
            Return Version
        End Get
    End Property

    Public ReadOnly Property Ready As Boolean Implements IApplication.Ready
        Get
            ' The engine has nothing to wait for. SharedCallbacks-style readiness checks that read
            ' this property therefore always go ahead.
            Return True
        End Get
    End Property

    Public Function IsInFunctionWizard() As Boolean Implements IApplication.IsInFunctionWizard
        ' Formulas here are never entered through a wizard, so functions that skip work in the
        ' wizard always do their work.
        Return False
    End Function

#End Region

#Region " Host members the engine does not have "

    Public ReadOnly Property ActiveCell As IRange Implements IApplication.ActiveCell
        Get
            ' Every member of this region throws on any use. Code that may run against this engine
            ' has to avoid them.
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As IWindow Implements IApplication.ActiveWindow
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property AutoCorrect As IAutoCorrect Implements IApplication.AutoCorrect
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Calculate and CalculateFull work here, but there is no state to report while or after they
    ''' run.
    ''' </summary>
    Public ReadOnly Property CalculationState As xlCalculationState Implements IApplication.CalculationState
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Function Caller() As IRange Implements IApplication.Caller
        ' Configured functions evaluated here cannot find the cell that called them.
        Throw New NotImplementedException()
    End Function

    Public Property Caption As String Implements IApplication.Caption
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property COMAddins As ICOMAddins Implements IApplication.COMAddins
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property CommandBars As ICommandBars Implements IApplication.CommandBars
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Function ConvertFormula(formula As Object, fromReferenceStyle As xlReferenceStyle, Optional toReferenceStyle As xlReferenceStyle = CType(0, xlReferenceStyle), Optional toAbsolute As xlReferenceType = CType(0, xlReferenceType), Optional relativeTo As IRange = Nothing) As Object Implements IApplication.ConvertFormula
        Throw New NotImplementedException()
    End Function

    Public Property CutCopyMode As Object Implements IApplication.CutCopyMode
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Cursor As xlMousePointer Implements IApplication.Cursor
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As xlMousePointer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Dialogs As IDialogs Implements IApplication.Dialogs
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property DisplayAlerts As Boolean Implements IApplication.DisplayAlerts
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property DisplayStatusBar As Boolean Implements IApplication.DisplayStatusBar
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property EditDirectlyInCell As Boolean Implements IApplication.EditDirectlyInCell
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property EnableEvents As Boolean Implements IApplication.EnableEvents
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property [Error] As IError Implements IApplication.Error
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Sub [GoTo](Optional reference As Object = Nothing, Optional scroll As Boolean = False) Implements IApplication.GoTo
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property Hwnd As Integer Implements IApplication.Hwnd
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property OriginalApplication As Object Implements IApplication.OriginalApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' EditSeries calls this from its cell picker inside a Try. With this engine the exception
    ''' passes its Finally, which restores the dialog's opacity, and then reaches the click
    ''' handler's caller.
    ''' </summary>
    Public Function InputBox(prompt As String, Optional [default] As String = "") As Object Implements IApplication.InputBox
        Throw New NotImplementedException()
    End Function

    Public Property Interactive As Boolean Implements IApplication.Interactive
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property International(index As XlApplicationInternational) As Object Implements IApplication.International
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property MailSystem As xlMailSystem Implements IApplication.MailSystem
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Missing As IMissing Implements IApplication.Missing
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property MultiThreadedCalculation As IMultiThreadedCalculation Implements IApplication.MultiThreadedCalculation
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Nothing can be scheduled, so work that relies on a later callback has to run at once
    ''' instead.
    ''' </summary>
    Public Sub OnTime(EarliestTime As Date, Procedure As String, Optional LatestTime As Date = Nothing, Optional Schedule As Boolean = True) Implements IApplication.OnTime
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property Parent As Object Implements IApplication.Parent
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Sub Quit() Implements IApplication.Quit
        ' There is no host process to end; the workbook set lives as long as this object.
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property Quitting As Boolean Implements IApplication.Quitting
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Function Run(Optional Macro As Object = Nothing, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Object Implements IApplication.Run
        ' Macros exist only in a host, so formulas here can reach configured functions through
        ' Evaluate but not macros by name.
        Throw New NotImplementedException()
    End Function

    Public Property ScreenUpdating As Boolean Implements IApplication.ScreenUpdating
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Selection As Object Implements IApplication.Selection
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property ShowErrors As Boolean Implements IApplication.ShowErrors
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property ShowPleaseWait As Boolean Implements IApplication.ShowPleaseWait
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property StatusBar As String Implements IApplication.StatusBar
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Windows As IWindows Implements IApplication.Windows
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Sub Hook_WindowActivate(handler As IAppEventHandler) Implements IApplication.Hook_WindowActivate
        Throw New NotImplementedException()
    End Sub

    Public Sub Unhook_WindowActivate(handler As IAppEventHandler) Implements IApplication.Unhook_WindowActivate
        Throw New NotImplementedException()
    End Sub

    Public Sub Hook_WindowDeactivate(handler As IAppEventHandler) Implements IApplication.Hook_WindowDeactivate
        Throw New NotImplementedException()
    End Sub

    Public Sub Unhook_WindowDeactivate(handler As IAppEventHandler) Implements IApplication.Unhook_WindowDeactivate
        Throw New NotImplementedException()
    End Sub

    Public Sub Hook_WorkbookDeactivate(handler As IWorkbookEventHandler) Implements IApplication.Hook_WorkbookDeactivate
        Throw New NotImplementedException()
    End Sub

    Public Sub Unhook_WorkbookDeactivate(handler As IWorkbookEventHandler) Implements IApplication.Unhook_WorkbookDeactivate
        Throw New NotImplementedException()
    End Sub

#End Region

#Region " Events (the engine raises none) "

    ''' <summary>
    ''' These events exist only so the interface is met. Handlers can be attached through the
    ''' interface, but nothing in this class ever raises them.
    ''' </summary>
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
    ''' <summary>
    ''' This is not raised after Calculate or CalculateFull either, so code waiting for it after a
    ''' recalculation never runs.
    ''' </summary>
    Public Event AfterCalculate() Implements IApplication.AfterCalculate
    Public Event SheetPivotTableUpdate(Sh As IWorksheet, Target As IPivotTable) Implements IApplication.SheetPivotTableUpdate
    Public Event WorkbookActivate(Wb As IWorkbook) Implements IApplication.WorkbookActivate
    Public Event WindowActivate(Wb As IWorkbook, Wn As IWindow) Implements IApplication.WindowActivate
    Public Event WindowDeactivate(Wb As IWorkbook, Wn As IWindow) Implements IApplication.WindowDeactivate

#End Region

End Class
