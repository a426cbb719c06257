' Handles Excel application events for the add-in: context menus, lookup buttons, pivot
' destination tracking, window handles, and trigger setup and button removal around workbook open,
' save and close. An edit goes through SheetChange, which finds objects whose triggers reference
' the changed range and waits until their precedents hold no #N/A. It then queues their ids for
' XDIFAsyncRefresh. A second path drains cellQueue on a background STA thread, started by a
' one-shot timer once selection has been still for waitTime ms. Both paths feed the shared
' ObjectIdQueue. UpdateObjects is gated by semaphore and threadMethod by slock.
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration
Imports System.Threading
Imports System.Windows.Threading
Imports ExcelDna.Integration

Namespace Fenmetia.Insight
	Friend Class ExcelHandlers
		''' <summary>
		''' This value in milliseconds is used three ways: as the quiet period after the last
		''' selection change, as the one-shot timer delay, and as the pause between screen-updating
		''' retries.
		''' </summary>
		Private Const waitTime As Integer = 500
		Private Shared _updatedCellsProcessingThread As Thread
		''' <summary>
		''' Created with only a callback, so it stays idle until Change arms it; every Change here
		''' passes period -1, making each firing a single tick.
		''' </summary>
		Private Shared updatedCellsTimer As New System.Threading.Timer(AddressOf Timer_Tick)
		Private Shared lastSelectionChanged As DateTime
		''' <summary>
		''' Holds sheet-qualified R1C1 address text that threadMethod evaluates; RangeInQueue
		''' matches against the same format.
		''' </summary>
		Private Shared cellQueue As New Queue(Of String)
		Friend Shared ObjectIdQueue As New Queue(Of String)
		Private Shared _lookupButtonThread As Thread
		Private Const Excel2003VersionNo As Double = 11.0
		Private Shared _workbookOpening As Boolean
		Private Shared slock As Object = New Object
		''' <summary>
		''' There is one permit. UpdateObjects gives it back only when it got no ids; after queuing
		''' ids it returns still holding it, so a later call waits in WaitOne until it is released.
		''' </summary>
		Public Shared semaphore As Semaphore = New Semaphore(initialCount:=1, maximumCount:=1)

		Public Shared Sub AfterCalculate()
			RefreshTracker.CalculateEndTime = Now
		End Sub


		Public Shared Sub SheetBeforeRightClick(ByVal Sh As Object, ByVal Target As Object, ByRef Cancel As Boolean)
			Try
				Menu.BuildRightClickMenu()
			Catch ex As Exception
				XDIFMsgBox.ShowEx(ex)
			End Try
		End Sub

		Public Shared Sub SheetBeforeDoubleClick(ByVal Sh As IWorksheet, ByVal Target As IRange, ByRef Cancel As Boolean)
			EnsureLookupButton(Target)
		End Sub

		''' <summary>
		''' When calculation is manual nothing happens. Otherwise the pivot's Tag identifies the
		''' tracked object, and TableRange2, which includes page fields, becomes its stored
		''' destination range.
		''' </summary>
		Public Shared Sub SheetPivotTableUpdate(ByVal Sh As IWorksheet, ByVal Target As IPivotTable)
			If InsightAddIn.IsActivated Then
				If ExcelStateManager.IsManualCalculation Then Return
				Dim uniqueId = NameManager.GetUniqueId(Target.Tag)
				If uniqueId IsNot Nothing Then NameManager.UpdatePivotTableDestinationRange(uniqueId, Target.TableRange2)
			End If
		End Sub

		Public Shared Sub WorkbookDeactivate(ByVal Wb As IWorkbook, ByVal Wn As IWindow)
			Return
		End Sub

		Public Shared Sub WorkbookActivate(ByVal Wb As IWorkbook)
			ExcelWindow.Handle = New IntPtr(Wb.Application.Hwnd)
			GC.Collect()
		End Sub

		Public Shared Sub WindowActivate(ByVal Wb As IWorkbook, ByVal Wn As IWindow)
			ExcelWindow.Handle = New IntPtr(Wb.Application.Hwnd)
		End Sub

		Public Shared Sub SheetActivate(ByVal Sh As IWorksheet)
			If _workbookOpening Then Return
			If RefreshHelpers.IsRefreshing Then Return
			If AutomationTracker.IsCopyingWorksheet Then Return
			If Sh.Name = "xdifFormatTemporaryWorksheet" OrElse Sh.Name = "xdifValidationLists" Then Return
			CleanUpHelpers.FixDuplicateUniqueIds(Sh.Application)
			If InsightAddIn.IsActivated Then
				Using CApp = Sh.Application.Clone
					If ExcelHelpers.GetExcelVersion(CApp) >= 12 Then InsightAddIn.InsightRibbon.InvalidateControl("DashboardModeButton")

					Dim ActCell = CApp.ActiveCell
					If ActCell IsNot Nothing Then EnsureLookupButton(ActCell)
				End Using
			End If
		End Sub

		Public Shared Sub SheetChange(ByVal Sh As IWorksheet, ByVal Target As IRange)
			Dim app = Sh.Application
			' Read through ThreadUtil.Invoke so Excel state is queried on its own thread.
			' Processing is skipped when calculation is manual, the function wizard is open or
			' Excel is not ready.
			Dim canProcess As Boolean = ThreadUtil.Invoke(Of Boolean)(Function() Not ExcelStateManager.IsManualCalculation AndAlso Not app.IsInFunctionWizard() AndAlso app.Ready)
			NameManager.FixedDestinationRangeNames.Clear()
			If canProcess Then
				Try
					ThreadUtil.Invoke(Sub() CleanUpHelpers.DeleteObjectIfEmpty(Target))
				Catch ex As Exception
					Trace.WriteLine("Failed to delete object.", "Error")
				End Try

				Dim indirectObjects As IList(Of String) = ThreadUtil.Invoke(Of IList(Of String))(Function() TriggerHelper.GetObjectIdsReferencingRange(app.ActiveWorkbook, Target))

				' With no referencing objects nothing more runs; otherwise the sheet is
				' recalculated first so the precedent check sees fresh values.
				If indirectObjects.Count > 0 Then
					ThreadUtil.Invoke(Sub() Sh.Calculate())
					Dim uiDispatcher = Dispatcher.CurrentDispatcher

					Try
						' The check is True only when no affected object has #N/A in its
						' precedents (out starts True and one hit makes it False). UpdateObjects
						' is queued as a macro only if that task ran to completion; a faulted or
						' cancelled task queues nothing.
						ThreadUtil.WaitFor(Function() uiDispatcher.InvokeAndWait(Of Boolean)(Function()
							Dim out As Boolean

							Using CApp As New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application)
								out = True
								For Each item In indirectObjects
									out = out AndAlso Not TriggerHelper.PrecedentsContainNAs(CApp.ActiveWorkbook, item)
								Next
							End Using
							Return out
						End Function)).ContinueWith(Sub(t As Task) ExcelAsyncUtil.QueueAsMacro(Sub() UpdateObjects(indirectObjects)), TaskContinuationOptions.OnlyOnRanToCompletion)
					Catch ex As Exception
						Trace.WriteLine("Task Failed: " & ex.Message, "Error")
					End Try
				End If
			End If
		End Sub

		''' <summary>
		''' On empty input the method just returns the permit. Otherwise the ids join ObjectIdQueue
		''' and XDIFAsyncRefresh is queued to run later as a macro.
		''' </summary>
		Private Shared Sub UpdateObjects(ByVal objectIds As IEnumerable(Of String))
			semaphore.WaitOne()
			Using app = ThreadUtil.Invoke(Of IApplication)(Function() New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application))
				If objectIds.Count > 0 Then
					objectIds.ToList.ForEach(Sub(item) ObjectIdQueue.Enqueue(item))
					ExcelAsyncUtil.QueueAsMacro(Sub() InsightAddIn.XDIFAsyncRefresh())
					Return
				End If
				semaphore.Release()
			End Using
		End Sub

		''' <summary>
		''' A stopped Thread cannot be restarted, so a missing or finished worker is replaced by a
		''' new unstarted STA thread; an existing live or unstarted one is reused.
		''' </summary>
		Public Shared Function GetBackgroundSTAThread() As Thread
			If _updatedCellsProcessingThread Is Nothing OrElse _updatedCellsProcessingThread.ThreadState = ThreadState.Stopped Then
				Dim out As Thread = New Thread(AddressOf threadMethod)
				out.SetApartmentState(ApartmentState.STA)
				out.Name = "STAThread"
				_updatedCellsProcessingThread = out
				Return out
			Else
				Return _updatedCellsProcessingThread
			End If
		End Function

		''' <summary>
		''' This debounces on selection. If the selection changed 200 ms ago, 200 &lt; 500 and the
		''' tick is re-armed through ScheduleTimer. After 500 ms an idle worker is started, and a
		''' busy one means another tick in 500 ms.
		''' </summary>
		Private Shared Sub Timer_Tick(state As Object)
			If System.Threading.Thread.CurrentThread.Name Is Nothing Then System.Threading.Thread.CurrentThread.Name = "UpdateCellsTimerThread"
			Dim diff As TimeSpan = Now - lastSelectionChanged
			If diff.TotalMilliseconds < waitTime Then
				ScheduleTimer()
				Exit Sub
			End If
			Dim thread = GetBackgroundSTAThread()
			Select Case thread.ThreadState
				Case ThreadState.Unstarted, ThreadState.Stopped
					thread.Start()
				Case Else
					updatedCellsTimer.Change(waitTime, -1)
			End Select
		End Sub

		''' <summary>
		''' Re-arms only when addresses are waiting and no worker is alive; otherwise nothing fires
		''' until Change is called again.
		''' </summary>
		Private Shared Sub ScheduleTimer()
			If cellQueue.Count > 0 AndAlso Not GetBackgroundSTAThread.IsAlive Then
				updatedCellsTimer.Change(waitTime, -1)
			End If
		End Sub

		Private Shared Function RangeInQueue(target As IRange) As Boolean
			Dim out As Boolean = False
			' Produces absolute R1C1 without the workbook, so C2 on Sheet1 gives 'Sheet1'!R2C3.
			Dim val = "'" & target.Worksheet.Name & "'!" & target.Address(True,
																		 True, xlReferenceStyle.xlR1C1, False)
			If cellQueue.Where(Function(item) item = val).Count > 0 Then out = True

			Return out
		End Function

		<STAThreadAttribute>
		Public Shared Sub threadMethod()

			SyncLock slock
				Dim refreshed As Boolean = False
				Dim app As IApplication = Nothing
				Dim excelCalcError As Boolean = False

				' The timer is disarmed first so no tick fires while the queue drains; SyncLock
				' keeps two runs from overlapping.
				updatedCellsTimer.Change(dueTime:=-1, period:=-1)
				Try
					app = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, True)
					If app.Calculation <> CalculationMode.Manual Then
						Dim recalculated As Boolean = False
						While cellQueue.Count > 0

							Dim celladdress = cellQueue.Dequeue
							Dim val As Object = app.Evaluate(celladdress)
							If TypeOf val Is IRange Then
								Using cell As IRange = CType(val, IRange).Clone
									Dim perfTimer As DateTime = Now
									Using wb = app.ActiveWorkbook.Clone
										For Each item In TriggerHelper.GetObjectIdsReferencingRange(wb, cell)
											' Only the sheet of the first cell found to have a
											' referencing object is recalculated, once per run;
											' cells on other sheets get no recalculation here.
											If Not recalculated Then
												Using sheet = cell.Worksheet.Clone
													sheet.Calculate()
												End Using
												recalculated = True
											End If
											ObjectIdQueue.Enqueue(item)
										Next
									End Using
								End Using
							End If
						End While

						If ObjectIdQueue.Count > 0 Then
							Trace.WriteLine("Updating Lists and Tables", "System")
							refreshed = True
							app.Run("XDIFAsyncRefresh")
						End If

					Else
						cellQueue.Clear()
					End If

				Catch ex As InvalidOperationException
					' COM and invalid-operation errors mark the run failed. The address in hand
					' was already dequeued, so the retry armed below sees only what is left. Other
					' exceptions are not caught.
					excelCalcError = True
				Catch ex As Runtime.InteropServices.COMException
					excelCalcError = True
				End Try
				' Screen updating is forced back on after a failure or a started refresh, and the
				' wrapper is disposed in both branches.
				If excelCalcError Then
					ForceRestoreScreenUpdating(app)
					If app IsNot Nothing Then app.Dispose()
					updatedCellsTimer.Change(waitTime, -1)
				Else
					If refreshed Then
						ForceRestoreScreenUpdating(app)
					End If

					If app IsNot Nothing Then app.Dispose()
				End If

			End SyncLock
			Application.ExitThread()
		End Sub

		Private Shared Sub TurnOnScreenUpdating()
			Using app = ExcelProviders.Application.Clone
				app.ScreenUpdating = True
			End Using
		End Sub

		Private Shared Sub RestoreCursor()
			Using app = ExcelProviders.Application.Clone
				app.Cursor = xlMousePointer.xlDefault
			End Using
		End Sub

		''' <summary>
		''' Retries every 500 ms until ScreenUpdating can be set, so it blocks its thread as long as
		''' Excel refuses; with app Nothing it returns at once.
		''' </summary>
		Private Shared Sub ForceRestoreScreenUpdating(ByVal app As IApplication)
			Dim res As Boolean = False
			While app IsNot Nothing AndAlso Not res
				Try
					app.ScreenUpdating = True
					res = True
					Trace.WriteLine("Restored screen updating!", "Verbose")
				Catch ex As Exception
					Trace.WriteLine("Failed to restore screen, sleeping!", "Error")
					Thread.Sleep(waitTime)
				End Try
			End While
		End Sub

		Public Shared Sub SheetDeactivate(ByVal Sh As IWorksheet)
			Return
		End Sub

		Public Shared Function GetLookupButtonSTAThread(ByVal target As IRange) As Thread
			' The field is not assigned here, so while it is Nothing each call returns a fresh
			' unstarted thread that the caller must start.
			If _lookupButtonThread Is Nothing Then
				Trace.WriteLine("STA Thread created", "Verbose")
				Dim out As Thread = New Thread(AddressOf ShowLookupButtonMethod)
				out.SetApartmentState(ApartmentState.STA)
				out.Name = "LookupButtonThread"
				Return out
			Else
				Return _lookupButtonThread
			End If
		End Function

		<STAThreadAttribute>
		Public Shared Sub ShowLookupButtonMethod()

			Trace.WriteLine("Lookup Button Thread started", "Verbose")

			Dim xlApp As IApplication = Nothing
			xlApp = New ExcelDnaCOMProvider.Application(ExcelDna.Integration.ExcelDnaUtil.Application, True)
			' A button is shown only for a Range selection in automatic calculation; any other
			' selection is skipped.
			If xlApp.Calculation <> CalculationMode.Manual AndAlso xlApp.Selection IsNot Nothing AndAlso
			   TypeOf xlApp.Selection Is IRange Then
				EnsureLookupButton(CType(xlApp.Selection, IRange))

			End If
			xlApp.Dispose()
		End Sub

		Public Shared Sub SheetSelectionChange(ByVal Sh As IWorksheet, ByVal Target As IRange)
			' No button is drawn while either dialog is open, but the timestamp is always updated,
			' which holds off Timer_Tick for another 500 ms.
			If Not ObjectManager.IsShowing AndAlso Not ArgumentsDialog.Showing Then EnsureLookupButton(Target)
			lastSelectionChanged = Now
		End Sub

		''' <summary>
		''' A workbook opened while the add-in is active gets its objects' triggers, and is refreshed
		''' if it asks for that (queued, so Excel has finished opening it). Sheet activations while
		''' it opens are ignored.
		''' </summary>
		Public Shared Sub WorkbookOpen(ByVal Wb As IWorkbook)
			ExcelWindow.Handle = New IntPtr(Wb.Application.Hwnd)
			If Not InsightAddIn.IsActivated Then Return
			_workbookOpening = True
			Try
				' A failed trigger setup is logged and does not stop the refresh check queued
				' below.
				TriggerHelper.AddOrUpdateTriggers(Wb)
			Catch ex As Exception
				Trace.WriteLine($"Unable to add the triggers of {Wb.Name}: {ex.Message}", "Error")
			Finally
				_workbookOpening = False
			End Try
			ExcelAsyncUtil.QueueAsMacro(Sub()
											Try
												InsightAddIn.RefreshWorkbookIfRequired()
											Catch ex As Exception
												XDIFMsgBox.ShowEx(ex)
											End Try
										End Sub)
		End Sub

		''' <summary>
		''' The lookup buttons are drawn on the sheets only while the workbook is open: they go
		''' before it closes.
		''' </summary>
		Public Shared Sub WorkbookBeforeClose(ByVal Wb As IWorkbook, ByRef Cancel As Boolean)
			Try
				' Errors are only logged and Cancel is left untouched, so the close goes ahead
				' either way.
				Wb.RemoveLookupButtonsX()
			Catch ex As Exception
				Trace.WriteLine($"Unable to remove the lookup buttons of {Wb.Name}: {ex.Message}", "Error")
			End Try
		End Sub

		''' <summary>
		''' Lookup buttons are not saved with the workbook.
		''' </summary>
		Public Shared Sub WorkbookBeforeSave(ByVal Wb As IWorkbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)
			Try
				' As on close, a failure is only logged and the save still proceeds.
				Wb.RemoveLookupButtonsX()
			Catch ex As Exception
				Trace.WriteLine($"Unable to remove the lookup buttons of {Wb.Name}: {ex.Message}", "Error")
			End Try
		End Sub

	End Class
End Namespace
