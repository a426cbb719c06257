' Refreshes data objects such as lists, tables, pivots, validations and visualisations, for one
' range, one worksheet or a whole workbook. UpdateObject does the work for each object: it builds
' a view for the object's type, runs its query, writes it to the sheet and saves its definition.
' The other methods share static state: an IsRefreshing flag, a counter that staggers
' visualisation delays, post-refresh actions that the range and worksheet refreshes run and then
' clear, and sheet/address pairs for cells unlocked before recalculation. When RefreshLockedCells
' is set, those cells are recorded. Once RequireRelockPostRefresh is true, RelockCellsPostRefresh
' or RelockCells locks their droppable formulas again and empties the list.
Imports Fenmetia.Insight.Configuration
Imports ADODB
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

   ''' <summary>
   ''' Helper functions for refreshing data objects
   ''' </summary>
   Public NotInheritable Class RefreshHelpers

      ''' <summary>
      ''' Set by RefreshWorksheets. Clearing it through the property also resets the visualisation
      ''' counter.
      ''' </summary>
      Private Shared _isRefreshing As Boolean
      ''' <summary>
      ''' Base wait for visualisations. Each visualisation gets this value minus a multiple of 100.
      ''' </summary>
      Private Const VisualisationUpdateDelay As Integer = 1800
      Private Shared _RefreshLockedCells As Boolean
      ''' <summary>
      ''' Actions queued while objects update, such as deferred view disposal. RefreshRange and
      ''' RefreshWorksheets run them and then clear them.
      ''' </summary>
      Private Shared ReadOnly _postRefreshActions As New List(Of Action)
      ''' <summary>
      ''' The current visualisation's position in the delay cycle. After the first increment it
      ''' stays between 1 and 17.
      ''' </summary>
      Private Shared _numVisualisationsWaiting As Integer = 0
      ''' <summary>
      ''' Pairs of worksheet name and cell address waiting to be relocked. The list overload of
      ''' SetCellsToRelock can replace it with the caller's own list object.
      ''' </summary>
      Private Shared _relockCellAddresses As IList(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))

      ''' <summary>
      ''' Private constructor: the class is used only through its shared members.
      ''' </summary>
      Private Sub New()
      End Sub

      ''' <summary>
      ''' Gets the collection of post-refresh actions
      ''' </summary>
      Friend Shared ReadOnly Property PostRefreshActions() As ICollection(Of Action)
         Get
            Return _postRefreshActions
         End Get
      End Property

      ''' <summary>
      ''' Determines whether Insight is in the process of a Refresh
      ''' </summary>
      Public Shared Property IsRefreshing() As Boolean
         Get
            Return _isRefreshing
         End Get
         Set(ByVal value As Boolean)
            _isRefreshing = value
            If value = False Then
               ' Restarts the delay cycle, so the next refresh's first visualisation gets the
               ' longest wait again.
               _numVisualisationsWaiting = 0
            End If
         End Set
      End Property

      Private Shared ReadOnly Property RelockCellAddresses As ILookup(Of String, String)
         Get
            ' Rebuilt on every read, so it reflects all additions so far. Several addresses on one
            ' sheet form a single group keyed by the sheet name.
            Return _relockCellAddresses.ToLookup(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
         End Get
      End Property

      ''' <summary>
      ''' Sets the cells to be relocked after refresh
      ''' </summary>
      ''' <param name="cells">The cells.</param>
      Public Shared Sub SetCellsToRelock(cells As IList(Of IRange), worksheet As IWorksheet)
         ' Appends rather than replaces. Addresses are fully absolute. They include the external
         ' (workbook and sheet) part only when AutomationTracker.IsAutomating is false.
         _relockCellAddresses.AddRange(cells.Select(Function(r) New KeyValuePair(Of String, String)(worksheet.Name, r.Address(True, True, XlReferenceStyle.xlA1, Not AutomationTracker.IsAutomating, Nothing))))
      End Sub

      ''' <summary>
      ''' Sets the cells to be relocked after refresh
      ''' </summary>
      ''' <param name="cellLookup">The cells lookup in form "SheetName,Address"</param>
      Public Shared Sub SetCellsToRelock(cellLookup As IList(Of KeyValuePair(Of String, String)))
         ' Replaces the pending list with the caller's list itself, not a copy, so the relock
         ' methods' later Clear empties the caller's list too.
         _relockCellAddresses = cellLookup
      End Sub

      ''' <summary>
      ''' Indicates list/table cells should be locked before refresh and relocked before post-refresh code is executed.
      ''' </summary>
      ''' <value><c>true</c> if [refresh locked cells]; otherwise, <c>false</c>.</value>
      Public Shared Property RefreshLockedCells() As Boolean
         Get
            Return _RefreshLockedCells
         End Get
         Set(ByVal value As Boolean)
            _RefreshLockedCells = value
         End Set
      End Property

      Public Shared ReadOnly Property RequireRelockPostRefresh() As Boolean
         Get
            ' True only when relocking is switched on and at least one address is pending. An
            ' empty or Nothing list gives false.
            Return RefreshLockedCells AndAlso _relockCellAddresses IsNot Nothing AndAlso _relockCellAddresses.Count > 0
         End Get
      End Property

      ''' <summary>
      ''' Reports whether any pending address holds #N/A, as judged by
      ''' SuppressionHelpers.rangeContainsNA, over every sheet group.
      ''' </summary>
      Public Shared Function RelockCellsContainNA() As Boolean
         Dim contained As Boolean = False

         For Each grp In RelockCellAddresses
            For Each address In grp

               If SuppressionHelpers.rangeContainsNA(address) Then
                  contained = True
                  Exit For
               End If
            Next
         Next

         Return contained
      End Function

      ''' <summary>
      ''' Works through a cloned application. For each sheet group, it finds the worksheet by name
      ''' in the clone's active workbook, so the group keys must name sheets in that workbook. It
      ''' then locks the cells whose formulas are droppable.
      ''' </summary>
      Public Shared Sub RelockCellsPostRefresh()
         Using clone = ExcelProviders.Application.Clone
            ' Dropped formulas we want to replace
            Dim formulas = DropFormulasHelper.GetDroppableFormulas()
            For Each grp In RelockCellAddresses
               Using worksheet = clone.ActiveWorkbook.Worksheets(grp.Key)
                  Using targetRange As IRange = RangeHelpers.GetRangeFromAddresses(grp, worksheet)
                     ' DisposableList disposes every collected cell range when the block ends.
                     Using cellsToDrop As New DisposableList(Of IRange)
                        For Each c In targetRange.GetCellsToDrop(formulas, DropMode.All, Nothing)
                           cellsToDrop.Add(c)
                        Next
                        cellsToDrop.LockFormulas(formulas)
                     End Using
                  End Using
               End Using
            Next
         End Using
         ' Emptying the list makes RequireRelockPostRefresh false, so the same cells are not
         ' relocked twice.
         _relockCellAddresses.Clear()
      End Sub

      ''' <summary>
      ''' Like RelockCellsPostRefresh, but the caller supplies the worksheets keyed by name. A key
      ''' missing from the lookup yields no worksheets, so its addresses are skipped. Several
      ''' worksheets under one key each get the same addresses.
      ''' </summary>
      Public Shared Sub RelockCells(worksheetLookup As ILookup(Of String, IWorksheet))
         Using clone = ExcelProviders.Application.Clone
            ' Formulas we want to drop and replace after refresh
            Dim formulas = DropFormulasHelper.GetDroppableFormulas()
            For Each grp In RelockCellAddresses

               For Each worksheet In worksheetLookup(grp.Key)
                  Using targetRange = RangeHelpers.GetRangeFromAddresses(grp, worksheet)
                     Using cellsToDrop As New DisposableList(Of IRange)
                        For Each c In targetRange.GetCellsToDrop(formulas, DropMode.All, Nothing)
                           cellsToDrop.Add(c)
                        Next
                        cellsToDrop.LockFormulas(formulas)
                     End Using
                  End Using
               Next
            Next
         End Using
         ' As above, emptying the list ends the pending relock.
         _relockCellAddresses.Clear()
      End Sub

      ''' <summary>
      ''' Refreshes the specified range.
      ''' </summary>
      ''' <param name="range">The range to be refreshed.</param>
      Public Shared Sub RefreshRange(ByVal range As IRange)
         ' Defaults: refresh follows each object's refresh mode, and dependent cells are
         ' recalculated.
         Dim overrideRefreshMode As Boolean = False
         Dim recalculate As Boolean = True
         Dim dest = DestinationRangeHelpers.GetDestinationRangeName(range)
         If dest IsNot Nothing Then
            ' If the range lies wholly inside a data object's destination range, the refresh is
            ' forced and recalculation skipped. For example, a selection inside a table's output
            ' forces an update even in manual mode, while a selection that only partly overlaps
            ' keeps the defaults.
            overrideRefreshMode = range.IsEntirelyWithin(dest.RefersToRange)
            recalculate = Not overrideRefreshMode
         End If
         RefreshRange(range, recalculate, overrideRefreshMode)
      End Sub

      ''' <summary>
      ''' Refreshes the specified range.
      ''' </summary>
      ''' <param name="range">The range.</param>
      ''' <param name="recalculate">if set to <c>true</c> dependent cells will be recalculated.</param>
      ''' <param name="overrideRefreshMode">if set to <c>true</c> refresh will occur regardless of the RefreshMode setting.</param>
      Public Shared Sub RefreshRange(ByVal range As IRange, ByVal recalculate As Boolean, ByVal overrideRefreshMode As Boolean)
         ' Read before SetToManual, so the user's own calculation mode decides later whether to
         ' calculate.
         Dim calcAutomatic As Boolean = range.Application.Calculation = CalculationMode.Automatic
         Dim sm As New ExcelStateManager()
         Try
            sm.SetToManual()
            NameManager.CleanUpNames(range.Worksheet)

            If recalculate Then
               ' Started only when recalculating. The Finally block ends it under the same
               ' condition.
               RefreshTracker.BeginRefreshTracking()
            End If

            For Each dObj In RangeHelpers.GetDataObjects(range)
               ' overrideRefreshMode becomes forceUpdate, so objects in manual refresh mode are
               ' updated too.
               UpdateObject(dObj.UniqueId, range.Application, overrideRefreshMode)
            Next

            ' Run post-refresh actions
            For Each a In PostRefreshActions
               a()
            Next
            ' Cleared so these actions do not run again in a later refresh.
            PostRefreshActions.Clear()

            If recalculate Then
               Dim relockCells As IList(Of IRange) = Nothing
               If RefreshLockedCells Then
                  ' Unlock returns the cells it unlocked. They are recorded after calculation so a
                  ' later relock can lock them again.
                  relockCells = DropFormulasHelper.Unlock(range)
               End If

               ' Turn off Refreshing here so that the queries aren't run again.
               sm.RestoreFromManual()

               ' Set calc mode to manual so we don't get Excel perturbing the range EMs when we relock cells.
               sm.SetToManual()

               ' Marks the range for recalculation. It is calculated now only if the user's mode
               ' was automatic; otherwise it waits for the user's next calculation.
               range.Dirty()
               If calcAutomatic Then
                  range.Calculate()
               End If

               If calcAutomatic OrElse relockCells IsNot Nothing Then
                  ' Calculation is monitored when it ran or when cells were unlocked, even in
                  ' manual mode.
                  Globals.DataEngine.MonitorCalculation()
               End If

               If relockCells IsNot Nothing Then
                  ' Appends these cells, with this worksheet's name, to the pending relock list.
                  SetCellsToRelock(relockCells, range.Worksheet)
               End If
            End If

         Catch ex As Exception
            ' Catch and log, don't rethrow!
            XDIFMsgBox.ShowEx(New InsightException("Refresh cells failed.", ex))
         Finally
            ' Runs on success and on failure, so the calculation mode is always handed back.
            sm.RestoreFromManual()

            If recalculate = True Then
               RefreshTracker.EndRefreshTracking()
            End If
         End Try
      End Sub

      ''' <summary>
      ''' Refreshes all lists and tables on the given worksheets.
      ''' </summary>
      ''' <param name="worksheets">The worksheets to process.</param>
      ''' <param name="calculationMode">The calculation mode specified by the process initiating the call.</param>
      Public Shared Sub RefreshWorksheets(worksheets As IEnumerable(Of IWorksheet), calculationMode As CalculationMode)
         ' Start time passed to HasUserCancelled after each sheet.
         Dim startTime As Date = Now
         IsRefreshing = True

         ' Kept across all sheets. Once any sheet has unlocked cells, every later sheet is
         ' calculated and the whole list is handed over again.
         Dim lockedCells As New List(Of KeyValuePair(Of String, String))

         For Each w In worksheets
            Try
               ' Drops actions left from any earlier refresh before this sheet starts.
               _postRefreshActions.Clear()

               ' Activating the sheet also makes its workbook active. UpdateObject reads the
               ' active workbook for protection checks and triggers.
               w.Activate()

               If RefreshLockedCells Then
                  ' Cells are unlocked only on sheets whose contents are not protected.
                  If Not w.ProtectContents Then
                     Dim wsName = w.Name
                     For Each r In DropFormulasHelper.Unlock(w)
                        ' Unlike the IRange overload of SetCellsToRelock, this always stores the
                        ' external form of the address.
                        lockedCells.Add(New KeyValuePair(Of String, String)(wsName, r.Address(True, True, XlReferenceStyle.xlA1, True, Nothing)))
                     Next
                  End If
               End If

               UpdateWorksheetListsAndTables(w)

               ' refresh NA cells based formulas in case previous refresh loaded #NAME or #REF
               w.UsedRange.Dirty()
               RepairWorksheetFunctions(w)

               ' Calculates when the caller asked for automatic mode, or when cells were unlocked
               ' and must settle before relocking.
               If calculationMode = Interfaces.Excel.CalculationMode.Automatic OrElse lockedCells.Count > 0 Then
                  w.Calculate()
                  Globals.DataEngine.MonitorCalculation()
                  If lockedCells.Count > 0 Then
                     ' Passes the accumulating list itself, so the pending list becomes this list
                     ' object.
                     SetCellsToRelock(lockedCells)
                  End If
               End If

               'post refresh actions
               For Each a In PostRefreshActions
                  a()
               Next
               PostRefreshActions.Clear()
            Catch ex As Exception
               ' Cleared before rethrowing, so the flag and visualisation counter are not left set
               ' by a failed sheet.
               IsRefreshing = False
               Throw
            Finally
               ' Checked in Finally, so a cancellation is noticed even after an error. Throwing
               ' here replaces any exception already in flight.
               If ExcelStateManager.HasUserCancelled(startTime) Then
                  IsRefreshing = False
                  Throw New InsightException(ResourceHelper.GetString("Messages\Refresh", "Refresh_Was_Cancelled"))
               End If
            End Try
         Next
         ' Reached only when every sheet finished without error or cancellation.
         IsRefreshing = False

      End Sub

      ''' <summary>
      ''' Checks for NA cells that may show name or reference errors
      ''' </summary>
      ''' <param name="sheet">The sheet to check.</param>
      Private Shared Sub RepairWorksheetFunctions(sheet As Interfaces.Excel.IWorksheet)
         ' refresh NA cells based formulas in case previous refresh loaded #NAME or #REF
         Dim showErrors = sheet.UsedRange.SpecialCells(XlCellType.xlCellTypeFormulas, XlSpecialCellsValue.xlErrors)
         ' Continues only when SpecialCells returned something, which it does when formula cells
         ' with errors are found.
         If showErrors IsNot Nothing Then
            ' Acts only when at least one error cell shows #NAME?.
            If showErrors.Find("#NAME?", Nothing, xlFindLookIn.xlValues, xlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlNext, True, False, Nothing) IsNot Nothing Then
               ' Replacing "=" with "=" re-enters each formula, so Excel parses it again and can
               ' resolve names that exist now.
               showErrors.Replace("=", "=", xlLookAt.xlPart, Nothing, False, False, Nothing, Nothing)
            End If
         End If
      End Sub

      ''' <summary>
      ''' Each sheet is updated in turn, and each call sets and restores its own calculation state.
      ''' </summary>
      Public Shared Sub UpdateWorkbookListsAndTables(workbook As Interfaces.Excel.IWorkbook)
         For Each sheet In workbook.Worksheets
            UpdateWorksheetListsAndTables(sheet)
         Next
      End Sub

      ''' <summary>
      ''' Updates objects dependant on a given range.
      ''' </summary>
      ''' <param name="target">The range.</param>
      Public Shared Sub UpdateDependantInsightObjects(target As Interfaces.Excel.IRange)
         Dim application As IApplication = target.Application
         ' Invalid objects are deleted first, so the lookup below finds only live objects.
         CleanUpHelpers.DeleteInvalidInsightObjects(target.Worksheet.Parent)
         Using sm As New ExcelStateManager(application) With {.SwitchSheetsOnRestore = True}
            ' Only objects whose definitions reference the changed range are updated.
            For Each uniqueId In TriggerHelper.GetObjectIdsReferencingRange(target.Worksheet.Parent, target)
               Using nm As New NameManager(uniqueId, application)
                  If nm.GetSourceObject() IsNot Nothing Then
                     If NameManager.GetZeroSuppresion(application) IsNot Nothing AndAlso NameManager.GetZeroSuppressionOnRefresh(application) Then
                        ' Removes suppression before the update, so the object writes into the
                        ' full, unsuppressed area.
                        SuppressionHelpers.Unsuppress(application)
                     End If
                     UpdateObject(uniqueId, application)


                     ' Suppression is applied again after the update: the sheet is calculated
                     ' first so suppression sees current values, then fully unsuppressed and
                     ' suppressed again.
                     If (NameManager.GetZeroSuppresion(application) IsNot Nothing AndAlso NameManager.GetZeroSuppressionOnRefresh(application)) _
                           OrElse SuppressionHelpers.ApplySuppressNeeded(nm.Worksheet.Name) Then
                        target.Worksheet.Calculate()
                        SuppressionHelpers.Unsuppress(application)
                        SuppressionHelpers.SuppressRange(application)
                     End If

                  End If
               End Using
            Next
            ' Restores the saved state. SwitchSheetsOnRestore returns to the sheet that was active
            ' before.
            sm.RestoreState()
         End Using
      End Sub

      ''' <summary>
      ''' Updates all INSIGHT lists and tables that are on the given worksheet.
      ''' </summary>
      ''' <param name="worksheet">The worksheet.</param>
      Public Shared Sub UpdateWorksheetListsAndTables(worksheet As IWorksheet)
         Dim application As IApplication = worksheet.Application
         Dim sm As New ExcelStateManager
         Try
            ' Manual calculation stops each object's output from triggering recalculation
            ' mid-refresh.
            sm.SetToManual()

            NameManager.AddS7WorkbookNames(worksheet.Parent)
            ' Removes zero suppression before the update, so objects write into the full,
            ' unsuppressed area.
            If NameManager.GetZeroSuppresion(application) IsNot Nothing AndAlso NameManager.GetZeroSuppressionOnRefresh(application) Then
               SuppressionHelpers.Unsuppress(application)
            End If
            NameManager.CleanUpNames(worksheet)

            Dim i As Integer = 1
            ' Only automatic-mode objects with a source take part. They are sorted by the text of
            ' their type name, so objects of one type update together.
            Dim nameManagers = From nm In NameManager.GetNameManagers(worksheet)
                               Where nm.GetRefreshMode() = RefreshUpdateMode.Automatic AndAlso nm.GetSourceObject() IsNot Nothing
                               Order By nm.GetObjectType().ToString
            Dim nameManagerList = nameManagers.ToList()
            For Each n In nameManagerList
               ' After a cancel, the remaining objects are skipped but still disposed below.
               If Not ExcelStateManager.HasUserCancelled Then
                  Dim typeStr = n.GetObjectTypeString.ToLower
                  Dim uname = n.GetUserDefinedName()
                  ' The status bar shows the current position i of the total count, for example "3
                  ' of 5".
                  ExcelProviders.Application.StatusBar = String.Format(ResourceHelper.GetString("StatusBar", "Updating_Sheet_Objects"), worksheet.Name, typeStr, uname, i, nameManagers.Count)
                  'update Object by uniqueId
                  Try
                     UpdateObject(n.UniqueId, application)
                  Catch
                     ' SkipWhile starts at the failing manager itself. That manager and every
                     ' later one are disposed before rethrowing, because the Dispose below is not
                     ' reached.
                     For Each rest In nameManagerList.SkipWhile(Function(m) m IsNot n)
                        rest.Dispose()
                     Next
                     Throw
                  End Try
                  i += 1
               End If
               n.Dispose()
            Next

            ' After all updates, suppression is reapplied to the freshly calculated sheet.
            If NameManager.GetZeroSuppresion(application) IsNot Nothing AndAlso NameManager.GetZeroSuppressionOnRefresh(application) Then
               worksheet.Calculate()
               SuppressionHelpers.Unsuppress(application)
               SuppressionHelpers.SuppressRange(application)
            End If
         Finally
            ' Setting Nothing hands the status bar back to Excel's own messages.
            worksheet.Application.StatusBar = Nothing
            sm.RestoreState()
         End Try
      End Sub

      Public Shared Function UpdateObject(uniqueId As String, application As IApplication) As IRange
         ' Not forced: an object in manual refresh mode is skipped, and Nothing is returned.
         Return UpdateObject(uniqueId, application, False)
      End Function

      ''' <summary>
      ''' Returns the updated object's destination range. Returns Nothing when the object has no
      ''' source, or when it is in manual mode and not forced.
      ''' </summary>
      Public Shared Function UpdateObject(uniqueId As String, application As IApplication, forceUpdate As Boolean) As Interfaces.Excel.IRange

         Using nm As New NameManager(uniqueId, application)
            Dim sourceObject As XDIFObjectBase = nm.GetSourceObject()
            If sourceObject IsNot Nothing Then
               ' forceUpdate bypasses the Automatic refresh mode check.
               If forceUpdate OrElse nm.GetRefreshMode() = RefreshUpdateMode.Automatic Then
                  Dim view As DataObject
                  Dim objName As String = nm.GetUserDefinedName()
                  If String.IsNullOrWhiteSpace(objName) Then
                     ' Falls back to the source object's short description so error messages still
                     ' name the object.
                     objName = sourceObject.GetShortDescription()
                  End If
                  Dim targetRange As IRange = Nothing
                  ' Lets the Catch block end tracking only if it was started.
                  Dim trackingBegun As Boolean = False
                  view = Nothing
                  Try
                     Dim objType As Configuration.XDIFObjectType = nm.GetObjectType()
                     Dim applyDefaultTableStyle As Boolean = False
                     Select Case objType
                        Case Configuration.XDIFObjectType.DataValidation, Configuration.XDIFObjectType.ValidationList
                           view = New DataValidation(uniqueId, application, True)
                           ' Data validation returns here. It skips the query, triggers and
                           ' definition save that follow, and is disposed here.
                           targetRange = view.DestinationRange.Clone
                           view.Dispose()
                           Return targetRange
                        Case Configuration.XDIFObjectType.DataList, Configuration.XDIFObjectType.DataRow, Configuration.XDIFObjectType.HeaderRowList, Configuration.XDIFObjectType.HeaderColumnList
                           Dim listView As DataList = New DataList(uniqueId, application, True)
                           view = listView
                           listView.InsertColumnHeaders = nm.GetShowColumnHeaders()
                           listView.AutoFormat = nm.GetAutoFormat()
                           Dim wkb As IWorkbook = application.ActiveWorkbook
                           'check if the workbook is protected
                           If wkb.ProtectWindows Or wkb.ProtectStructure Then
                              Throw New InsightException(String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Unprotect_To_Refresh"), objName))
                           End If
                        Case Configuration.XDIFObjectType.DataTable, Configuration.XDIFObjectType.Table
                           Dim tableView As DataTable = New DataTable(uniqueId, application)
                           view = tableView
                           tableView.InsertColumnHeaders = nm.GetShowColumnHeaders()
                           tableView.AutoFormat = nm.GetAutoFormat()
                           ' Read now, but applied only after the definition is saved.
                           applyDefaultTableStyle = nm.GetApplyDefaultTableStyleParam()
                           Dim wkb As IWorkbook = application.ActiveWorkbook

                           If wkb.ProtectWindows Or wkb.ProtectStructure Then
                              Throw New InsightException(String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Unprotect_To_Refresh"), objName))
                           End If

                        Case Configuration.XDIFObjectType.Visualisation
                           view = New DataVisualisation(uniqueId, application)
                           ' VisualisationUpdateDelay \ 100 - 1 is 17, so the counter runs 1 to 17
                           ' and then returns to 1. The 17th visualisation waits 100, and the 18th
                           ' waits 1700 again.
                           _numVisualisationsWaiting = (_numVisualisationsWaiting Mod (VisualisationUpdateDelay \ 100 - 1)) + 1
                           ' Each visualisation in the same refresh waits 100 less than the one
                           ' before. The first gets 1800 - 100 = 1700, the second 1600 and the
                           ' third 1500. The count resets when IsRefreshing is set to False and
                           ' wraps back to the first delay so the delay stays positive.
                           CType(view, DataVisualisation).UpdateDelay = VisualisationUpdateDelay - (_numVisualisationsWaiting * 100)

                        Case Configuration.XDIFObjectType.Pivot, Configuration.XDIFObjectType.PivotConnect, Configuration.XDIFObjectType.FlattenedPivotTable
                           view = New Fenmetia.Insight.PivotTable(uniqueId, application)

                        Case Else
                           ' An unhandled object type ends up wrapped as a refresh failure by the
                           ' Catch below.
                           Throw New NotImplementedException
                     End Select

                     If forceUpdate Then
                        ' Forced updates are tracked per view. Tracking ends after the Try, or in
                        ' the Catch on failure.
                        RefreshTracker.BeginRefreshTracking(view)
                        trackingBegun = True
                     End If

                     Dim unresolvedValues As Boolean

                     If objType = Configuration.XDIFObjectType.DataTable OrElse objType = Configuration.XDIFObjectType.Table Then
                        ' A column hash of -1 marks a table whose user values are not resolved.
                        ' Those values are loaded now and saved to the sheet after the query.
                        If nm.GetColumnHashCode() = -1 Then
                           unresolvedValues = True
                           view.UserValues = nm.GetUnresolvedUserValues(True)
                        End If
                     End If

                     Dim AddsFilter As FilterItemCollection = Nothing


                     If TypeOf view Is DataList Then
                        AddsFilter = CType(view, DataList).FilterItems
                     ElseIf TypeOf view Is PivotTable Then
                        AddsFilter = CType(view, PivotTable).FilterItems
                     End If

                     ' Types without filter items use an empty collection, so the filter count
                     ' passed on is 0.
                     If AddsFilter Is Nothing Then AddsFilter = New FilterItemCollection()

                     Dim oldFilterCount As Integer = AddsFilter.Count
                     ' Works on a copy, then assigns the adjusted list back to the view.
                     Dim tmp = New List(Of String)(view.UserValues)

                     UserValuesManager.FixUserValuesCollection(tmp, New ParameterCollection(view.XDIFObject, view.XDIFObject.VisibleParameters), nm.GetParameterNames, oldFilterCount)
                     view.UserValues = tmp

                     Dim filterState As AutoFilterInfo = Nothing

                     Select Case objType
                        Case Configuration.XDIFObjectType.DataList, Configuration.XDIFObjectType.DataRow, Configuration.XDIFObjectType.HeaderRowList, Configuration.XDIFObjectType.HeaderColumnList
                           Dim listView As DataList = CType(view, DataList)
                           listView.AutoFilter = listView.HasFiltering()
                           ' The sheet's AutoFilter is captured before filtering is cleared, and
                           ' restored after Build.
                           filterState = listView.DestinationRange.Worksheet.GetAutoFilter()
                           listView.ClearOrRemoveFilteringIfRequired()
                           listView.DefaultSortAndSelectItems()
                           ' The query runs through the DataListBase implementation with the
                           ' list's selection, sort and filters.
                           CType(listView, DataListBase).ExecuteQuery(listView.SelectedItems, listView.SortItems, listView.FilterItems)
                        Case Configuration.XDIFObjectType.DataValidation, Configuration.XDIFObjectType.ValidationList
                           Dim datval = CType(view, DataValidation)
                           CType(datval, DataListBase).ExecuteQuery(datval.SelectedItems, datval.SortItems, Nothing)
                        Case Configuration.XDIFObjectType.Pivot, Configuration.XDIFObjectType.PivotConnect, Configuration.XDIFObjectType.FlattenedPivotTable
                           Dim pivotdata = CType(view, Fenmetia.Insight.PivotTable)
                           CType(pivotdata, DataListBase).ExecuteQuery(pivotdata.SelectedItems, pivotdata.SortItems, pivotdata.FilterItems)
                        Case Configuration.XDIFObjectType.Visualisation
                           'Don't call QueryTable
                        Case Else
                           ' Table types use the view's own ExecuteQuery.
                           view.ExecuteQuery()
                     End Select

                     If unresolvedValues Then
                        view.SaveUserValues(view.DestinationRange.Worksheet)
                     End If
                     Trace.WriteLine(String.Format("Building {0} '{1}'", objType.ToString, objName), "System")
                     If TypeOf view IsNot DataValidation Then
                        ' Build writes the query result into the destination range on the sheet.
                        view.Build()
                        If filterState IsNot Nothing Then view.DestinationRange.Worksheet.EnableAutoFilter(filterState)
                     End If
                     ' Triggers are stored in the active workbook, activated earlier by
                     ' RefreshWorksheets.
                     TriggerHelper.AddOrUpdateTriggers(application.ActiveWorkbook, nm)
                     view.SaveDefinition()

                     If applyDefaultTableStyle Then
                        view.ApplyStyle()
                     End If

                  Catch ave As AccessViolationException
                     ' Rethrown unchanged: tracking is not ended, the view is not disposed, and
                     ' the error is not wrapped.
                     Throw
                  Catch ex As Exception
                     If trackingBegun Then RefreshTracker.EndRefreshTracking(view)
                     If view IsNot Nothing Then view.Dispose()
                     ' The message gives the object name, the sheet and the relative destination
                     ' address.
                     Throw New InsightException(String.Format(ResourceHelper.GetString("Messages\Refresh", "Refresh_Failed_Detail"), objName, nm.Worksheet.Name, nm.GetDestinationRange().Address(False, False, XlReferenceStyle.xlA1, False, Nothing)), ex)
                  End Try

                  ' When the try block throws, this line is never reached and the tracking begun
                  ' above is ended in the Catch block instead.
                  If forceUpdate Then
                     RefreshTracker.EndRefreshTracking(view)
                  End If

                  ' During a workbook refresh, the live destination range is returned and the
                  ' view's disposal waits as a post-refresh action. Otherwise the range is cloned
                  ' before disposal, so the caller keeps a usable range.
                  If RefreshTracker.IsWorkbookRefreshing Then
                     targetRange = view.DestinationRange
                     PostRefreshActions.Add(
                     Sub()
                        view.Dispose()
                     End Sub)
                  Else
                     targetRange = view.DestinationRange.Clone
                     view.Dispose()
                  End If
                  Return targetRange
               End If
            End If

            ' Reached when there is no source object, or when the object is in manual mode without
            ' forceUpdate.
            Return Nothing
         End Using
      End Function
   End Class


End Namespace
