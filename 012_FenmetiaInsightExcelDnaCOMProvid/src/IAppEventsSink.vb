' Receives Excel application events through the COM interface IAppEvents and raises each one again
' as a .NET event, with typed wrappers in place of raw Object arguments. Each handler takes the
' same path: it wraps every incoming COM object, raises the matching event, and then lets its
' Using block dispose the wrappers after all subscribers have returned. Subscribers should
' therefore not keep a wrapper after their handler ends. Cancel flags travel ByRef through the
' events, so a value a subscriber sets is returned to the caller of the interface method.
Imports System.Runtime.InteropServices

''' <summary>
''' Helper class acting as a proxy between Excel events and INSIGHT events
''' </summary>
''' <seealso cref="Fenmetia.Insight.ExcelDnaCOMProvider.IAppEvents" />
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
Public NotInheritable Class IAppEventsSink
  Implements IAppEvents

  ''' <summary>
  ''' Public events that subscribers attach to. Their wrapper arguments are valid only while the
  ''' raising handler is running.
  ''' </summary>
  Public Event SheetActivate(Sh As Interfaces.Excel.IWorksheet)
  ''' <summary>
  ''' Cancel is declared ByRef so that a subscriber's assignment reaches the COM caller.
  ''' </summary>
  Public Event SheetBeforeRightClick(Sh As Interfaces.Excel.IWorksheet, Target As Interfaces.Excel.IRange, ByRef Cancel As Boolean)
  Public Event SheetBeforeDoubleClick(Sh As Interfaces.Excel.IWorksheet, Target As Interfaces.Excel.IRange, ByRef Cancel As Boolean)
  Public Event SheetChange(Sh As Interfaces.Excel.IWorksheet, Target As Interfaces.Excel.IRange)
  Public Event SheetDeactivate(Sh As Interfaces.Excel.IWorksheet)
  Public Event WorkbookActivate(Wb As Interfaces.Excel.IWorkbook)
  Public Event WorkbookDeactivate(Wb As Interfaces.Excel.IWorkbook)
  Public Event WindowActivate(Wb As Interfaces.Excel.IWorkbook, Wn As Window)
  Public Event WindowDeactivate(Wb As Interfaces.Excel.IWorkbook, Wn As Window)
  Public Event WorkbookOpen(Wb As Interfaces.Excel.IWorkbook)
  Public Event WorkbookNewSheet(Wb As Interfaces.Excel.IWorkbook, Sh As Interfaces.Excel.IWorksheet)
  Public Event SheetSelectionChange(Sh As Interfaces.Excel.IWorksheet, Target As Interfaces.Excel.IRange)
  Public Event WorkbookBeforeClose(Wb As Interfaces.Excel.IWorkbook, ByRef Cancel As Boolean)
  Public Event WorkbookBeforeSave(Wb As Interfaces.Excel.IWorkbook, SaveAsUI As Boolean, ByRef Cancel As Boolean)
  Public Event AfterCalculate()
  Public Event SheetPivotTableUpdate(Sh As Interfaces.Excel.IWorksheet, Target As Interfaces.Excel.IPivotTable)

  ''' <summary>
  ''' Has no arguments, so there is nothing to wrap and the event is forwarded directly.
  ''' </summary>
  Sub IAppEvents_AfterCalculate() Implements IAppEvents.AfterCalculate
    RaiseEvent AfterCalculate()
  End Sub

  Sub IAppEvents_WorkbookActivate(Wb As Object) Implements IAppEvents.WorkbookActivate
    ' The wrapper is disposed as soon as RaiseEvent returns, because the handlers run
    ' synchronously inside the Using block.
    Using WrappedWb = New Workbook(Wb)
      RaiseEvent WorkbookActivate(WrappedWb)
    End Using
  End Sub

  Sub IAppEvents_WorkbookDeactivate(Wb As Object) Implements IAppEvents.WorkbookDeactivate
    Using WrappedWb = New Workbook(Wb)
      RaiseEvent WorkbookDeactivate(WrappedWb)
    End Using
  End Sub

  ''' <summary>
  ''' Only the workbook is wrapped. Subscribers receive Nothing for the window argument, and Wn is
  ''' not used.
  ''' </summary>
  Sub IAppEvents_WindowActivate(Wb As Object, Wn As Object) Implements IAppEvents.WindowActivate
    Using WrappedWb = New Workbook(Wb)
      RaiseEvent WindowActivate(WrappedWb, Nothing)
    End Using
  End Sub

  Sub IAppEvents_WindowDeactivate(Wb As Object, Wn As Object) Implements IAppEvents.WindowDeactivate
    Using WrappedWb = New Workbook(Wb)
      RaiseEvent WindowDeactivate(WrappedWb, Nothing)
    End Using
  End Sub

  Sub IAppEvents_SheetActivate(Sh As Object) Implements IAppEvents.SheetActivate
    Using WrappedSh = New Worksheet(Sh)
      RaiseEvent SheetActivate(WrappedSh)
    End Using
  End Sub

  Sub IAppEvents_SheetBeforeRightClick(Sh As Object, Target As Object, ByRef Cancel As Boolean) Implements IAppEvents.SheetBeforeRightClick
    ' In the nested Using blocks, the range wrapper is disposed first and the sheet wrapper
    ' second, the reverse of the order they were created.
    Using WrappedSh = New Worksheet(Sh)
      Using WrappedTarget = New Range(Target)
        ' Cancel is the ByRef parameter of this method, so if a subscriber sets it to True, the
        ' COM caller sees True.
        RaiseEvent SheetBeforeRightClick(WrappedSh, WrappedTarget, Cancel)
      End Using
    End Using
  End Sub

  Sub IAppEvents_SheetBeforeDoubleClick(Sh As Object, Target As Object, ByRef Cancel As Boolean) Implements IAppEvents.SheetBeforeDoubleClick
    Using WrappedSh = New Worksheet(Sh)
      Using WrappedTarget = New Range(Target)
        RaiseEvent SheetBeforeDoubleClick(WrappedSh, WrappedTarget, Cancel)
      End Using
    End Using
  End Sub

  Sub IAppEvents_SheetSelectionChange(Sh As Object, Target As Object) Implements IAppEvents.SheetSelectionChange
    ' Follows the same wrap, raise and dispose pattern as the other sheet events, but has no
    ' Cancel flag to pass back.
    Using Wrapped = New Worksheet(Sh)
      Using WrappedTarget = New Range(Target)
        RaiseEvent SheetSelectionChange(Wrapped, WrappedTarget)
      End Using
    End Using
  End Sub

  Sub IAppEvents_SheetChange(Sh As Object, Target As Object) Implements IAppEvents.SheetChange
    Using Wrapped = New Worksheet(Sh)
      Using WrappedTarget = New Range(Target)
        RaiseEvent SheetChange(Wrapped, WrappedTarget)
      End Using
    End Using
  End Sub

  Sub IAppEvents_SheetDeactivate(Sh As Object) Implements IAppEvents.SheetDeactivate
    Using WrappedSh = New Worksheet(Sh)
      RaiseEvent SheetDeactivate(WrappedSh)
    End Using
  End Sub

  ''' <summary>
  ''' The target is wrapped as a PivotTable, not a Range, to match the typed event signature.
  ''' </summary>
  Sub IAppEvents_SheetPivotTableUpdate(Sh As Object, Target As Object) Implements IAppEvents.SheetPivotTableUpdate
    Using Wrapped = New Worksheet(Sh)
      Using WrappedTarget = New PivotTable(Target)
        RaiseEvent SheetPivotTableUpdate(Wrapped, WrappedTarget)
      End Using
    End Using
  End Sub

  Sub IAppEvents_WorkbookBeforeClose(Wb As Object, ByRef Cancel As Boolean) Implements IAppEvents.WorkbookBeforeClose
    Using WrappedWb = New Workbook(Wb)
      ' A subscriber can stop the close by setting Cancel to True, which returns through this
      ' ByRef parameter.
      RaiseEvent WorkbookBeforeClose(WrappedWb, Cancel)
    End Using
  End Sub

  Sub IAppEvents_WorkbookBeforeSave(Wb As Object, SaveAsUI As Boolean, ByRef Cancel As Boolean) Implements IAppEvents.WorkbookBeforeSave
    Using WrappedWb = New Workbook(Wb)
      ' SaveAsUI is passed by value, so subscribers can read it but cannot change it. Only Cancel
      ' flows back.
      RaiseEvent WorkbookBeforeSave(WrappedWb, SaveAsUI, Cancel)
    End Using
  End Sub

  Sub IAppEvents_WorkbookNewSheet(Wb As Object, Sh As Object) Implements IAppEvents.WorkbookNewSheet
    ' The workbook is wrapped before the new sheet, so the sheet wrapper is disposed before the
    ' workbook wrapper.
    Using WrappedWb = New Workbook(Wb)
      Using WrappedSh = New Worksheet(Sh)
        RaiseEvent WorkbookNewSheet(WrappedWb, WrappedSh)
      End Using
    End Using
  End Sub

  Sub IAppEvents_WorkbookOpen(Wb As Object) Implements IAppEvents.WorkbookOpen
    ' Handled in the same way as WorkbookActivate. The wrapper lasts only for the duration of the
    ' event.
    Using WrappedWb = New Workbook(Wb)
      RaiseEvent WorkbookOpen(WrappedWb)
    End Using
  End Sub

End Class
