' Captures Excel application settings (screen updating, calculation mode, error display, alerts,
' events, interactivity) and the current selection, switches them to a quiet manual mode for bulk
' work, and later puts them back. A caller builds an instance, which by default snapshots at once,
' then calls SetToManual, and afterwards RestoreState or RestoreFromManual. The Change* and
' RestoreSelection flags pick which settings each step touches, so they must be set before the
' snapshot is taken. Most reads and writes of the application go through ThreadUtil.Invoke. A
' shared timestamp, separate from any instance, records when the user last cancelled so that
' long-running code can poll for it.
Imports System.Globalization
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Configuration
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' Excel State Management

Public Class ExcelStateManager
    Implements IDisposable

#Region " Current Cancel tracking "

    ''' <summary>
    ''' Process-wide time of the last cancel; it stays at DateTime.MinValue until UserHasCancelled
    ''' is first called, so no cancel is reported before then.
    ''' </summary>
    Private Shared _userCancelledTime As DateTime
    Private Const CancelledWaitTime As Integer = 3000

    Public Shared Sub UserHasCancelled()
        _userCancelledTime = Now()
    End Sub

    ''' <summary>
    ''' Reports a cancel made within the last 3000 ms: a cancel at 10:00:00.000 checked at
    ''' 10:00:02.500 gives since = 09:59:59.500 and returns True, but checked at 10:00:03.500 it
    ''' returns False.
    ''' </summary>
    Public Shared Function HasUserCancelled() As Boolean
        Return HasUserCancelled(Now.AddMilliseconds(-CancelledWaitTime))
    End Function

    ''' <summary>
    ''' Before Excel version 12 this uses the fixed three-second window; from 12 on it counts only
    ''' cancels made after RefreshTracker.CalculateEndTime.
    ''' </summary>
    Public Shared Function HasUserCancelledCalculation(application As IApplication) As Boolean
        If ExcelHelpers.GetExcelVersion(application) < 12 Then
            Return HasUserCancelled(Now.AddMilliseconds(-CancelledWaitTime))
        Else
            Return HasUserCancelled(RefreshTracker.CalculateEndTime)
        End If
    End Function

    ''' <summary>
    ''' Pumps the Windows message queue first, unless keys are being sent, so queued click or key
    ''' handlers that call UserHasCancelled run before the comparison.
    ''' </summary>
    Public Shared Function HasUserCancelled(ByVal since As DateTime) As Boolean
        If Not WinAPI.SendingKeys Then
            System.Windows.Forms.Application.DoEvents()
        End If
        Return _userCancelledTime > since
    End Function

#End Region

    ''' <summary>
    ''' Loaded once from resources and shown when SetToManual hits a COMException.
    ''' </summary>
    Public Shared ReadOnly EXCELBUSYMESSAGE As String = ResourceHelper.GetString("Messages\General", "Excel_Busy")


    ''' <summary>
    ''' The Change* flags decide which settings SnapshotState records, SetToManual changes and
    ''' RestoreFromManual puts back. All of them default to True except ChangeInterative; this one
    ''' and RestoreSelection govern only the selection part of RestoreState.
    ''' </summary>
    Private _SwitchSheetsOnRestore As Boolean = False
    Public Property SwitchSheetsOnRestore() As Boolean
        Get
            Return _SwitchSheetsOnRestore
        End Get
        Set(ByVal value As Boolean)
            _SwitchSheetsOnRestore = value
        End Set
    End Property

    Private _ChangeScreenUpdating As Boolean = True
    Public Property ChangeScreenUpdating() As Boolean
        Get
            Return _ChangeScreenUpdating
        End Get
        Set(ByVal value As Boolean)
            _ChangeScreenUpdating = value
        End Set
    End Property

    Private _ChangeCalculationMode As Boolean = True
    Public Property ChangeCalculationMode() As Boolean
        Get
            Return _ChangeCalculationMode
        End Get
        Set(ByVal value As Boolean)
            _ChangeCalculationMode = value
        End Set
    End Property

    Private _ChangeShowErrors As Boolean = True
    Public Property ChangeShowErrors() As Boolean
        Get
            Return _ChangeShowErrors
        End Get
        Set(ByVal value As Boolean)
            _ChangeShowErrors = value
        End Set
    End Property

    Private _ChangeDisplayAlerts As Boolean = True
    Public Property ChangeDisplayAlerts() As Boolean
        Get
            Return _ChangeDisplayAlerts
        End Get
        Set(ByVal value As Boolean)
            _ChangeDisplayAlerts = value
        End Set
    End Property

    Private _ChangeEnableEvents As Boolean = True
    Public Property ChangeEnableEvents() As Boolean
        Get
            Return _ChangeEnableEvents
        End Get
        Set(ByVal value As Boolean)
            _ChangeEnableEvents = value
        End Set
    End Property

    Private _RestoreSelection As Boolean = True
    Public Property RestoreSelection() As Boolean
        Get
            Return _RestoreSelection
        End Get
        Set(ByVal value As Boolean)
            _RestoreSelection = value
        End Set
    End Property

    Private _ChangeInterative As Boolean = False
    Public Property ChangeInterative() As Boolean
        Get
            Return _ChangeInterative
        End Get
        Set(ByVal value As Boolean)
            _ChangeInterative = value
        End Set
    End Property

    ''' <summary>
    ''' Works on a clone of the provider's application and snapshots at once with the default flags.
    ''' To use other flags, pass False for snapshot, set the flags, then call SnapshotState or
    ''' SetToManual.
    ''' </summary>
    Sub New()
        MyClass.New(True)
    End Sub

    Sub New(ByVal snapshot As Boolean)
        MyClass.New(snapshot, ExcelProviders.Application.Clone())
    End Sub

    Sub New(ByVal application As IApplication)
        MyClass.New(True, application)
    End Sub

    ''' <summary>
    ''' With snapshot False nothing is recorded, so RestoreState and RestoreFromManual fail their
    ''' contract check and, if that check returns, restore nothing.
    ''' </summary>
    Sub New(ByVal snapshot As Boolean, ByVal application As IApplication)
        If application Is Nothing Then Throw New ArgumentNullException("application")
        _application = application
        If snapshot Then
            SnapshotState()
        End If
    End Sub

    ''' <summary>
    ''' Reads the ForceScreenUpdating app setting once and caches it; a missing or unparsable value
    ''' gives False. SetToManual writes this value to ScreenUpdating, and Sleep only waits when it
    ''' is True.
    ''' </summary>
    Protected Shared ReadOnly Property ForceScreenUpdating() As Boolean
        Get
            Static screenUpdating As Boolean
            Static screenUpdatingSet As Boolean
            If Not screenUpdatingSet Then
                Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings("ForceScreenUpdating"), screenUpdating)
                screenUpdatingSet = True
            End If
            Return screenUpdating
        End Get
    End Property

    ''' <summary>
    ''' Caches the ScreenUpdateDelay app setting in milliseconds; an unparsable or missing value
    ''' leaves 0.
    ''' </summary>
    Protected Shared ReadOnly Property ScreedUpdateDelay() As Integer
        Get
            Static delay As Integer = -1
            If delay = -1 Then
                Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings("ScreenUpdateDelay"), delay)
            End If
            Return delay
        End Get
    End Property

    Private _initialScreenUpdating As Boolean
    Private _initalCalculationMode As CalculationMode
    Private _initialShowErrors As Boolean
    Private _initialDisplayAlerts As Boolean
    Private _initialEnableEvents As Boolean
    Private _initialInteractive As Boolean
    Private _activeCell As IRange
    Private _activeSelection As Object
    Private _stateSnapShotted As Boolean = False

    ''' <summary>
    ''' True once SnapshotState has run; it does not read Excel's calculation mode.
    ''' </summary>
    Public ReadOnly Property IsManual() As Boolean
        Get
            Return _stateSnapShotted
        End Get
    End Property


    Public Shared ReadOnly Property IsManualCalculation() As Boolean
        Get
            Return IsManualCalculation(ExcelProviders.Application)
        End Get
    End Property

    ''' <summary>
    ''' Reads the calculation mode through ThreadUtil.Invoke into a local, because the lambda cannot
    ''' return the value directly.
    ''' </summary>
    Public Shared ReadOnly Property IsManualCalculation(application As IApplication) As Boolean
        Get
            Dim calc As Boolean
            ThreadUtil.Invoke(Sub() calc = (application.Calculation = CalculationMode.Manual))
            Return calc
        End Get
    End Property

#Region " Snapshot State "

    ''' <summary>
    ''' Returns Nothing when the recorded selection is not an IRange, so both selection restore
    ''' steps skip their work.
    ''' </summary>
    Private Function GetSelectedRange() As IRange
        Dim _activeSelectionRange As IRange = Nothing
        If _activeSelection IsNot Nothing AndAlso TypeOf _activeSelection Is IRange Then _
            _activeSelectionRange = DirectCast(_activeSelection, IRange)
        Return _activeSelectionRange
    End Function

    ''' <summary>
    ''' Records only the settings whose flags are set at this moment. Calling it again, including
    ''' through a second SetToManual, overwrites the earlier values with whatever Excel holds now.
    ''' </summary>
    Public Sub SnapshotState()
        If ChangeScreenUpdating Then
            _initialScreenUpdating = ThreadUtil.Invoke(Function() _application.ScreenUpdating)
        End If
        If ChangeCalculationMode Then
            _initalCalculationMode = ThreadUtil.Invoke(Function() _application.Calculation)
        End If
        If ChangeShowErrors Then
            _initialShowErrors = ThreadUtil.Invoke(Function() _application.ShowErrors)
        End If
        If ChangeDisplayAlerts Then
            _initialDisplayAlerts = ThreadUtil.Invoke(Function() _application.DisplayAlerts)
        End If
        If ChangeEnableEvents Then
            _initialEnableEvents = ThreadUtil.Invoke(Function() _application.EnableEvents)
        End If
        If ChangeInterative Then
            _initialInteractive = ThreadUtil.Invoke(Function() _application.Interactive)
        End If
        If RestoreSelection Then
            _activeCell = ThreadUtil.Invoke(Function() _application.ActiveCell)
            _activeSelection = ThreadUtil.Invoke(Function() CObj(_application.Selection))
        End If
        _stateSnapShotted = True
    End Sub

#End Region

#Region " Restore from snapshot "

    Public Sub RestoreState()
        ' Sheet and cell restoring errors are swallowed, and the Finally block makes the
        ' application settings come back even when the selection cannot be restored.
        CustomContract.Requires(_stateSnapShotted, "RestoreState has been called before SnapshotState: there is no snapshot to restore from.")
        If _stateSnapShotted Then
            Try
                ' The sheet is switched first so that RestoreSelectedCells, which requires the
                ' selection's sheet to be active, can then succeed.
                If SwitchSheetsOnRestore Then RestoreSelectedWorksheet()
                If RestoreSelection Then RestoreSelectedCells()
            Catch ' just leave.
            Finally
                ' on the final state exit, restore the state of the application.
                RestoreFromManual()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Selects the recorded selection's worksheet only when it differs by name from the active
    ''' sheet.
    ''' </summary>
    Public Sub RestoreSelectedWorksheet()
        ThreadUtil.Invoke(
            Sub()
                Dim activeSelectionRange As IRange = GetSelectedRange()
                Dim activeSheet As IWorksheet = _application.ActiveSheet
                If activeSelectionRange IsNot Nothing AndAlso _
                    activeSheet IsNot Nothing AndAlso _
                    activeSelectionRange.Worksheet.Name <> activeSheet.Name Then activeSelectionRange.Worksheet.Select(True)
            End Sub)
    End Sub

    ''' <summary>
    ''' Acts only when the recorded range is on the active sheet: it reselects the whole range, then
    ''' activates the recorded cell so that it becomes the active cell again.
    ''' </summary>
    Public Sub RestoreSelectedCells()
        ThreadUtil.Invoke(
           Sub()
               Dim activeSelectionRange As IRange = GetSelectedRange()
               Dim activeSheet As IWorksheet = _application.ActiveSheet
               If activeSelectionRange IsNot Nothing AndAlso _
                   activeSheet IsNot Nothing AndAlso _
                   activeSelectionRange.Worksheet.Name = activeSheet.Name Then
                   activeSelectionRange.Select()
                   _activeCell.Activate()
               End If
           End Sub)
    End Sub

    Public Sub RestoreFromManual()
        CustomContract.Requires(_stateSnapShotted, "RestoreState has been called before SnapshotState: there is no snapshot to restore from.")
        If _stateSnapShotted Then
            ' Each setting is restored in its own call and is written only when Excel's current
            ' value differs from the recorded one, so unchanged settings are left alone.
            ThreadUtil.Invoke(
                Sub()
                    If ChangeShowErrors AndAlso _application.ShowErrors <> _initialShowErrors Then
                        _application.ShowErrors = _initialShowErrors
                    End If
                End Sub, 60, True)
            ThreadUtil.Invoke(
                Sub()
                    If ChangeDisplayAlerts AndAlso _application.DisplayAlerts <> _initialDisplayAlerts Then
                        _application.DisplayAlerts = _initialDisplayAlerts
                    End If
                End Sub, 60, True)
            ThreadUtil.Invoke(
                Sub()
                    If ChangeScreenUpdating AndAlso _application.ScreenUpdating <> _initialScreenUpdating Then
                        _application.ScreenUpdating = _initialScreenUpdating
                    End If
                End Sub, 60, True)
            ThreadUtil.Invoke(
                Sub()
                    If ChangeCalculationMode AndAlso _application.Calculation <> _initalCalculationMode Then
                        _application.Calculation = _initalCalculationMode
                    End If
                End Sub, 60, True)
            ThreadUtil.Invoke(
                Sub()
                    If ChangeEnableEvents AndAlso _application.EnableEvents <> _initialEnableEvents Then
                        _application.EnableEvents = _initialEnableEvents
                    End If
                End Sub, 60, True)
            ThreadUtil.Invoke(
                Sub()
                    If ChangeInterative AndAlso _application.Interactive <> _initialInteractive Then
                        _application.Interactive = _initialInteractive
                    End If
                End Sub, 60, True)
        End If
    End Sub

#End Region

#Region " Set to Manual "

    Public Function SetToManual() As Boolean
        Me.SnapshotState()
        Dim application As IApplication = _application
        Dim origninalCultureInfo As CultureInfo = Nothing
        Try
            ' The en-US culture is set for the duration of the COM calls and the original is put
            ' back in Finally, whatever the outcome.
            origninalCultureInfo = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            ' because we are changing the state, no need to Queue these calls, just execute them now.
            If ChangeScreenUpdating Then ThreadUtil.Invoke(Sub() application.ScreenUpdating = ForceScreenUpdating)
            If ChangeShowErrors Then ThreadUtil.Invoke(Sub() application.ShowErrors = False)
            ' Calculation is switched to manual only when a workbook is open.
            If ChangeCalculationMode AndAlso application.ActiveWorkbook IsNot Nothing Then ThreadUtil.Invoke(Sub() application.Calculation = CalculationMode.Manual)
            If ChangeDisplayAlerts Then ThreadUtil.Invoke(Sub() application.DisplayAlerts = False)
            If ChangeEnableEvents Then ThreadUtil.Invoke(Sub() application.EnableEvents = False)
            If ChangeInterative Then ThreadUtil.Invoke(Sub() application.Interactive = False)
            Return True
        Catch e As COMException
            ' A COMException shows the busy message and makes the function return False; other
            ' exceptions propagate after the culture is restored.
            XDIFMsgBox.ShowMsg(EXCELBUSYMESSAGE, e)
        Finally
            Thread.CurrentThread.CurrentCulture = origninalCultureInfo
        End Try
        Return False
    End Function

#End Region

#Region " Sleep while screenUpdating is off "

    Public Sub SetScreenUpdating(ByVal turnOn As Boolean)
        ' Marks screen updating as changed, so a later RestoreFromManual puts it back to the
        ' value it had before it was first changed.
        If Not ChangeScreenUpdating Then
            ' The current value is read here only when the flag was off, because otherwise
            ' SnapshotState has already stored it.
            _initialScreenUpdating = ThreadUtil.Invoke(Function() Me._application.ScreenUpdating)
        End If
        ChangeScreenUpdating = True
        ThreadUtil.Invoke(Sub() Me._application.ScreenUpdating = turnOn)
    End Sub

    ''' <summary>
    ''' Does nothing unless ForceScreenUpdating is set; otherwise it blocks for the configured delay
    ''' and then pumps messages so that Excel can repaint.
    ''' </summary>
    Public Shared Sub Sleep()
        If ForceScreenUpdating Then
            ' The sleep call representing the time required for the screen to update.
            Thread.Sleep(ScreedUpdateDelay)
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

#End Region

#Region " IDisposable Support "

    Private disposedValue As Boolean        ' To detect redundant calls
    Private _application As IApplication

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _activeCell = Nothing
            _activeSelection = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

End Namespace
