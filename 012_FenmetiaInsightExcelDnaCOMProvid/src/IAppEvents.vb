Imports System.Runtime.InteropServices

''' <summary>
''' Excel's application event interface (AppEvents), as the host calls it on an advised sink. Only
''' the events the add-in relays are declared; the dispatch ids are Excel's.
''' </summary>
<Guid("00024413-0000-0000-C000-000000000046")>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IAppEvents

  <DispId(&H619)> Sub SheetActivate(Sh As Object)
  <DispId(&H617)> Sub SheetBeforeDoubleClick(Sh As Object, Target As Object, ByRef Cancel As Boolean)
  <DispId(&H618)> Sub SheetBeforeRightClick(Sh As Object, Target As Object, ByRef Cancel As Boolean)
  <DispId(&H61C)> Sub SheetChange(Sh As Object, Target As Object)
  <DispId(&H61A)> Sub SheetDeactivate(Sh As Object)
  <DispId(&H616)> Sub SheetSelectionChange(Sh As Object, Target As Object)
  <DispId(&H86D)> Sub SheetPivotTableUpdate(Sh As Object, Target As Object)
  <DispId(&H61F)> Sub WorkbookOpen(Wb As Object)
  <DispId(&H620)> Sub WorkbookActivate(Wb As Object)
  <DispId(&H621)> Sub WorkbookDeactivate(Wb As Object)
  <DispId(&H622)> Sub WorkbookBeforeClose(Wb As Object, ByRef Cancel As Boolean)
  <DispId(&H623)> Sub WorkbookBeforeSave(Wb As Object, SaveAsUI As Boolean, ByRef Cancel As Boolean)
  <DispId(&H625)> Sub WorkbookNewSheet(Wb As Object, Sh As Object)
  <DispId(&H614)> Sub WindowActivate(Wb As Object, Wn As Object)
  <DispId(&H615)> Sub WindowDeactivate(Wb As Object, Wn As Object)
  <DispId(&HA34)> Sub AfterCalculate()

End Interface
