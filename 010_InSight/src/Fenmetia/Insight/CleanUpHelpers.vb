' Cleans up the add-in's objects in Excel workbooks: orphaned chart sheets, empty or unanchored
' named objects, stale pivot table outputs and data connections, and repeated unique IDs. Objects
' are found in two ways: through defined names handled by NameManager, and through text boxes
' inside charts whose text carries an ID or a chart sheet name. Duplicate fixing runs in a fixed
' order. GetDuplicates collects repeated IDs, FixDuplicates groups them by sheet,
' ProcessDuplicates assigns fresh IDs and renames names, and CleanUpDuplicate repoints pivot
' tables. Shared fields hold a reentrancy flag, the last ID handed out and per-workbook sheet
' lists that let later passes skip unchanged workbooks.
Imports System.Data.DataRowExtensions
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Class CleanUpHelpers
#Region "Fields"
  ''' <summary>
  ''' Reentrancy guard shared by both FixDuplicateUniqueIds overloads. While one pass runs, a nested
  ''' call returns at once without doing any work. The flag is reset in Finally, so an exception
  ''' cannot leave it set.
  ''' </summary>
  Private Shared _fixingDuplicates As Boolean
  ''' <summary>
  ''' Highest ID handed out so far by ProcessDuplicates. It keeps new IDs increasing across calls
  ''' even when the clock tick count has not moved past IDs issued earlier.
  ''' </summary>
  Private Shared _lastUniqueId As Long
  ''' <summary>
  ''' Maps a workbook name to the sheet names it had after the last application-wide pass.
  ''' GetDuplicates uses it to skip workbooks that have no sheet name outside that list.
  ''' </summary>
  Private Shared _checkedSheets As Dictionary(Of String, IList(Of String)) = New Dictionary(Of String, IList(Of String))
#End Region

#Region "Constructors"
#End Region

#Region "Public Methods"
  Public Shared Sub CleanUpChartWorksheets(workbook As IWorkbook)
    ' Sheets whose names do not match the chart pattern are the ones scanned for references. The
    ' pattern is unanchored, so any name that merely contains, for example, "xdif42_Chart" counts
    ' as a chart sheet.
    Dim sheetsQuery = workbook.Worksheets.Where(Function(item) Not New Regex("(xdif)(\d+)(_Chart)").IsMatch(item.Name))
    Dim validCharts = GetInsightChartIds(sheetsQuery)
    ' A chart sheet survives only if its exact name is in validCharts. For example, "xdif42_Chart"
    ' is kept only when some chart text box on a non-chart sheet reads exactly "xdif42_Chart".
    Dim chartSheets = workbook.Worksheets.Where(Function(item) New Regex("(xdif)(\d+)(_Chart)").IsMatch(item.Name)) _
        .Where(Function(item) validCharts.IndexOf(item.Name) = -1) _
        .Select(Function(item) item.Name) _
        .ToList()

    If chartSheets.Count > 0 Then
      Dim excelState As New ExcelStateManager()
      Try
        Dim excelApplication = ExcelProviders.Application
        excelState.SetToManual()

        ' An error stops the remaining deletions and is shown to the user; the Finally block
        ' restores Excel's state either way.
        For Each chartSheet As String In chartSheets
          workbook.Worksheets(chartSheet).Visible = xlSheetVisibility.xlSheetHidden
          workbook.Worksheets(chartSheet).Delete()
        Next

        excelApplication = Nothing
      Catch ex As Exception
        XDIFMsgBox.ShowEx(ex)
      Finally
        excelState.RestoreFromManual()
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Deletes the names of objects that lie wholly inside range and whose cells are all empty. This
  ''' applies only to the input and output types listed below; other types keep their names even
  ''' when empty.
  ''' </summary>
  Public Shared Sub DeleteObjectIfEmpty(range As IRange)
    If range Is Nothing Then
      Throw New ArgumentNullException("range")
    End If

    Dim excelApplication = range.Application
    Dim objectNames = DestinationRangeHelpers.GetDestinationRangeNames(range)

    For Each objectName As IName In objectNames
      Dim objectRange = objectName.RefersToRange
      Dim intersection = excelApplication.Intersect(range, objectRange)

      ' Containment test. With range A1:D10 and an object at B2:C3, the intersection is B2:C3, the
      ' same address, so the object is checked. An object at C9:E12 intersects as C9:D10 and is
      ' skipped.
      If intersection IsNot Nothing AndAlso objectRange.Address(True, True) = intersection.Address(True, True) Then
        If AreCellsEmpty(objectRange) Then
          Dim nameManager = New NameManager(objectRange)
          Select Case nameManager.GetObjectType()
            Case XDIFObjectType.RowInput,
                 XDIFObjectType.ArrayInput,
                 XDIFObjectType.TurningPoint,
                 XDIFObjectType.SolverOutput,
                 XDIFObjectType.GoalSeekOutput,
                 XDIFObjectType.DestinationArrayInput,
                 XDIFObjectType.DestinationRowInput

              nameManager.DeleteObjectNames()
          End Select
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' A single-cell range yields a scalar and a multi-cell range yields an array. Nothing (an empty
  ''' single cell) gives True, an array whose elements are all Nothing gives True, and any scalar
  ''' value gives False. An empty string counts as content, since only Nothing is tested.
  ''' </summary>
  Private Shared Function AreCellsEmpty(range As IRange) As Boolean
    Dim result = False
    Dim values = range.Value(XlRangeValueDataType.xlRangeValueDefault)

    If values Is Nothing Then
      result = True
    ElseIf TypeOf values Is Array Then
      Dim allEmpty = True

      For Each v In values
        If v IsNot Nothing Then
          allEmpty = False
          Exit For
        End If
      Next

      result = allEmpty
    End If

    Return result
  End Function

  ''' <summary>
  ''' A chart matches when any of its text boxes contains uniqueId as a substring. There is no early
  ''' exit, so the last matching chart on the sheet is returned. Shapes that throw on access are
  ''' skipped silently.
  ''' </summary>
  Public Shared Function GetInsightChart(uniqueId As String, worksheet As IWorksheet) As IChartObject
    Dim result As IChartObject = Nothing

    Dim chartObjects = worksheet.ChartObjects()

    If chartObjects.Count > 0 Then

      For Each chartObject In chartObjects
        Dim shapes = chartObject.Chart.Shapes

        If shapes.Count > 0 Then

          For i As Integer = 0 To shapes.Count - 1
            Try
              Dim shape = shapes(i)

              If shape.Type = MsoShapeType.msoTextBox Then
                If shape.TextFrame.Characters.Text.Contains(uniqueId) Then
                  result = chartObject
                End If
              End If
            Catch ex As Exception
            End Try

          Next
        End If
      Next

    End If

    Return result
  End Function

  ''' <summary>
  ''' Searches only the active workbook and returns the first worksheet's match in Worksheets order,
  ''' or Nothing.
  ''' </summary>
  Public Shared Function GetInsightChart(uniqueId As String) As IChartObject
    Dim result As IChartObject = Nothing
    Dim workbook = ExcelProviders.Application.ActiveWorkbook

    For Each worksheet In workbook.Worksheets
      result = GetInsightChart(uniqueId, worksheet)
      If result IsNot Nothing Then
        Exit For
      End If
    Next

    Return result
  End Function

  Public Shared Function GetInsightChartIds(worksheet As IWorksheet) As List(Of String)
    Return GetInsightChartIds(New List(Of IWorksheet) From {worksheet})
  End Function

  ''' <summary>
  ''' Collects text-box text only when it equals an existing sheet name of the parent workbook and
  ''' contains "xdif". The same name can be added more than once. The parent workbook is taken from
  ''' the first element, so at least one worksheet is required.
  ''' </summary>
  Private Shared Function GetInsightChartIds(worksheets As IEnumerable(Of IWorksheet)) As List(Of String)
    Dim result = New List(Of String)()
    Dim allWorksheets = worksheets(0).Parent.Worksheets
    ' Lazy query, so it is re-enumerated on every Contains call below.
    Dim allWorksheetNames = allWorksheets.Select(Function(item) item.Name)

    For Each worksheet In worksheets
      Dim chartObjects = worksheet.ChartObjects()

      If chartObjects.Count > 0 Then

        For Each chartObject In chartObjects
          Dim shapes = chartObject.Chart.Shapes

          If shapes.Count > 0 Then

            For i As Integer = 0 To shapes.Count - 1
              Try
                Dim shape = shapes(i)

                If shape.Type = MsoShapeType.msoTextBox Then
                  Dim shapeValue = shape.TextFrame.Characters.Text

                  If allWorksheetNames.Contains(shapeValue) AndAlso shapeValue.Contains("xdif") Then
                    result.Add(shapeValue)
                  End If
                End If
              Catch ex As Exception
              End Try
            Next

          End If
        Next

      End If
    Next

    Return result
  End Function

  Friend Shared Sub DeleteInvalidInsightObjects(workbook As IWorkbook)
    For Each worksheet As IWorksheet In workbook.Worksheets
      DeleteInvalidInsightObjects(worksheet)
    Next
  End Sub

  ''' <summary>
  ''' Any object whose destination range no longer resolves loses all of its names.
  ''' </summary>
  Friend Shared Sub DeleteInvalidInsightObjects(worksheet As IWorksheet)
    Dim nameManagers = NameManager.GetNameManagers(worksheet)

    For Each nameManager As NameManager In nameManagers
      Dim range As IRange = nameManager.GetDestinationRange

      If range Is Nothing Then
        nameManager.DeleteObjectNames()
      End If
    Next
  End Sub
#End Region

#Region "Private Methods"
  ''' <summary>
  ''' Deletes the sheet named "xdifValidationLists" and returns whether it did. Manual mode is
  ''' entered only when that sheet is found. Errors are swallowed, and the state is restored in
  ''' Finally.
  ''' </summary>
  Private Shared Function RemoveOldValidationWorksheets(workbook As IWorkbook) As Boolean
    Dim changesMade = False
    Dim excelState As New ExcelStateManager(workbook.Application)

    Try
      Dim worksheets = workbook.Worksheets

      For Each ws As IWorksheet In worksheets
        If ws.Name = "xdifValidationLists" Then
          excelState.SetToManual()

          ws.Visible = True
          ws.Delete()
          changesMade = True
        End If
      Next
    Catch ex As Exception
    Finally
      excelState.RestoreState()
    End Try

    Return changesMade
  End Function

  ''' <summary>
  ''' Works only on Excel version 12 or later and on unprotected sheets. For each pivot output whose
  ''' pivot table is no longer found, its names and one matching connection are deleted. Per-object
  ''' errors are swallowed, and the result is True in every case.
  ''' </summary>
  Public Shared Function CleanUpPivotTables(worksheet As IWorksheet) As Boolean
    Dim nameManagers As IList(Of NameManager)
    Dim excelVersion = ExcelHelpers.GetExcelVersion(worksheet.Application)

    If excelVersion >= 12 AndAlso Not worksheet.ProtectContents Then
      nameManagers = NameManager.GetNameManagers(worksheet)

      For Each nameManager As NameManager In nameManagers.Where(Function(n) n.GetObjectType().In(XDIFObjectType.PivotTableOutput, XDIFObjectType.PivotTableOutputBase))
        Dim pivotTable = PivotTableHelpers.GetPivotTable(nameManager.UniqueId)

        If pivotTable Is Nothing Then
          Try
            nameManager.DeleteObjectNames()

            Dim connections As IConnections = worksheet.Parent.Connections

            ' Connections are 0-based and walked backwards. Only the first match from the end is
            ' deleted.
            For i As Integer = connections.Count - 1 To 0 Step -1
              If connections(i).Name.Contains(nameManager.UniqueId) Then
                connections(i).Delete()
                Exit For
              End If
            Next
          Catch ex As Exception
          End Try
        End If
      Next
    End If

    Return True
  End Function

  Public Shared Function CleanUpDataConnections(workbook As IWorkbook) As Boolean
    Dim timer = Stopwatch.StartNew()
    ' Walks backwards so that deleting index i does not shift the lower indices not yet visited.
    For i = workbook.Connections.Count - 1 To 0 Step -1
      Try
        Dim uniqueId As String = PivotTableHelpers.GetUniqueIdFromConnection(workbook.Connections(i))
        ' Connections without an ID are left alone. Those with an ID but no destination range are
        ' deleted.
        If uniqueId IsNot Nothing Then
          Dim destinationName = NameManager.GetDestinationRange(uniqueId, workbook.Application)
          If destinationName Is Nothing Then
            workbook.Connections(i).Delete()
          End If
        End If
      Catch ex As Exception
      End Try
    Next
    timer.Stop()

    Return True
  End Function

  Public Shared Sub FixDuplicateUniqueIds(application As IApplication)
    If Not _fixingDuplicates Then
      _fixingDuplicates = True
      Try
        Dim cleanUpHelper = New CleanUpHelpers()
        Dim timer = Stopwatch.StartNew()
        Dim duplicates = cleanUpHelper.GetDuplicates(application)
        timer.Restart()
        cleanUpHelper.FixDuplicates(duplicates)

        ' Recorded only after the fix completes. If an exception occurs, _checkedSheets is
        ' unchanged, so the next pass rescans.
        For Each workbook In application.Workbooks
          _checkedSheets(workbook.Name) = workbook.Worksheets.Select(Function(ws) ws.Name).ToList()
        Next

        timer.Stop()
      Finally
        _fixingDuplicates = False
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Does not record into _checkedSheets, so every listed sheet is scanned on each call.
  ''' </summary>
  Public Shared Sub FixDuplicateUniqueIds(worksheets As IEnumerable(Of IWorksheet))
    If Not _fixingDuplicates Then
      _fixingDuplicates = True
      Try
        Dim cleanUpHelper = New CleanUpHelpers()
        Dim duplicates = cleanUpHelper.GetDuplicates(worksheets)
        cleanUpHelper.FixDuplicates(duplicates)
      Finally
        _fixingDuplicates = False
      End Try
    End If
  End Sub

  ''' <summary>
  ''' One ID list is shared across all workbooks. The first occurrence in Workbooks order is kept,
  ''' and every later occurrence, in any workbook, is reported.
  ''' </summary>
  Private Function GetDuplicates(application As IApplication) As IEnumerable(Of NameManager.Duplicate)
    Dim duplicateList As New List(Of NameManager.Duplicate)()
    Dim uniqueIdList As New List(Of String)()

    For Each workbook In application.Workbooks
      duplicateList.AddRange(GetDuplicates(workbook, uniqueIdList))
    Next

    Return duplicateList
  End Function

  Private Function GetDuplicates(worksheets As IEnumerable(Of IWorksheet)) As IEnumerable(Of NameManager.Duplicate)
    Return GetDuplicates(worksheets, New List(Of String)())
  End Function

  Private Function GetDuplicates(workbook As IWorkbook, uniqueIdList As ICollection(Of String)) As IEnumerable(Of NameManager.Duplicate)
    Dim duplicateList As New List(Of NameManager.Duplicate)()

    ' A workbook's IDs are only recorded, not reported, when all of its current sheet names were
    ' recorded by an earlier full pass. A new or renamed sheet forces a rescan.
    If _checkedSheets.ContainsKey(workbook.Name) AndAlso Not workbook.Worksheets.Where(Function(ws) Not _checkedSheets(workbook.Name).Contains(ws.Name)).Any() Then
      ' A skipped workbook still adds its IDs, so copies in later workbooks are still caught.
      ' Removed sheets never force a rescan, because only current sheet names are checked against
      ' the record.
      For Each checkedName As IName In NameManager.GetDestinationNames(workbook.Names)
        Dim checkedId = NameManager.GetUniqueIdFromName(checkedName)
        If Not uniqueIdList.Contains(checkedId) Then
          uniqueIdList.Add(checkedId)
        End If
      Next
      Return duplicateList
    End If

    Dim destinationNames = NameManager.GetDestinationNames(workbook.Names)

    For Each objectName As IName In destinationNames
      Dim uniqueId = NameManager.GetUniqueIdFromName(objectName)

      If uniqueIdList.Contains(uniqueId) Then
        ' The duplicate records the sheet that owns the name. FixDuplicates uses this to group
        ' duplicates by sheet.
        Dim duplicate = New NameManager.Duplicate(uniqueId, objectName.Parent)
        duplicateList.Add(duplicate)
      Else
        uniqueIdList.Add(uniqueId)
      End If
    Next

    Return duplicateList
  End Function

  Private Function GetDuplicates(worksheets As IEnumerable(Of IWorksheet), uniqueIdList As ICollection(Of String)) As IEnumerable(Of NameManager.Duplicate)
    Dim duplicateList As New List(Of NameManager.Duplicate)()

    For Each worksheet In worksheets
      Dim destinationNames = NameManager.GetDestinationNames(worksheet)

      For Each objectName As IName In destinationNames
        Dim uniqueId = NameManager.GetUniqueIdFromName(objectName)

        If uniqueIdList.Contains(uniqueId) Then
          Dim duplicate = New NameManager.Duplicate(uniqueId, objectName.Parent)
          duplicateList.Add(duplicate)
        Else
          uniqueIdList.Add(uniqueId)
        End If
      Next
    Next

    Return duplicateList
  End Function

  Private Sub FixDuplicates(duplicates As IEnumerable(Of NameManager.Duplicate))
    ' With no duplicates, nothing is touched, including the calculation mode.
    If duplicates.Any() Then
      Dim excelApplicaiton As IApplication = duplicates.First().WorkSheet.Application
      Dim calculation = excelApplicaiton.Calculation

      excelApplicaiton.Calculation = CalculationMode.xlCalculationManual

      Try
        Dim dupesByWorksheet = duplicates.ToLookup(Function(d) d.WorkSheet, New WorksheetNameComparer)

        For Each worksheet In dupesByWorksheet
          Dim uniqueIds As IEnumerable(Of String) = worksheet.Select(Function(d) d.UniqueId)

          ProcessDuplicates(uniqueIds, worksheet.Key)
        Next
      Finally
        ' Calculation is restored even on failure. The status bar reset comes after the Finally
        ' block, so it happens only on success.
        excelApplicaiton.Calculation = calculation
      End Try
      excelApplicaiton.StatusBar = Nothing

      ' Triggers are refreshed for every open workbook, and only when events are enabled.
      If excelApplicaiton.EnableEvents Then
        For Each workbook As IWorkbook In excelApplicaiton.Workbooks
          TriggerHelper.AddOrUpdateTriggers(workbook)
        Next
      End If

    End If
  End Sub

  Private Sub ProcessDuplicates(uniqueIds As IEnumerable(Of String), worksheet As IWorksheet)
    Dim totalCount = uniqueIds.Count()
    Dim currentCount = 0
    ' New IDs are the current tick count, or one past the last ID handed out if that is higher,
    ' plus a running offset. With a start of T, three duplicates on this sheet become T, T+1 and T+2.
    Dim defaultRandomUID As Long = Math.Max(DateTime.Now.Ticks, _lastUniqueId + 1)
    ' Each ID must appear only once in uniqueIds, because Add throws ArgumentException on a
    ' repeated key.
    Dim duplicateMap = New Dictionary(Of String, String)

    For Each uniqueId As String In uniqueIds
      Dim newUniqueId = defaultRandomUID + currentCount
      _lastUniqueId = newUniqueId
      currentCount += 1
      duplicateMap.Add(uniqueId, newUniqueId.ToString())

    Next

    Dim nameMap = New Dictionary(Of IName, String)

    ' Names are collected first and renamed afterwards, so the Names collection is not changed
    ' while it is enumerated. The match is by substring: ID "12" also matches a name containing
    ' "123", and the first ID in uniqueIds order wins.
    For Each Name As IName In worksheet.Names
      Dim fullName = Name.Name
      For Each uniqueId As String In uniqueIds
        If fullName.Contains(uniqueId) Then
          nameMap.Add(Name, duplicateMap(uniqueId))
          Exit For
        End If

      Next

    Next

    For Each replacement In nameMap.Keys
      If replacement IsNot Nothing Then
        NameManager.UpdateName(replacement, nameMap(replacement), Nothing)
      End If

    Next

    Dim worksheetName = worksheet.Name
    currentCount = 0

    ' Runs after all names are renamed. The status bar counts through the sheet's duplicates, for
    ' example "1 of 3", "2 of 3", "3 of 3".
    For Each duplicate In uniqueIds
      currentCount += 1
      ExcelProviders.Application.StatusBar = String.Format("Updating '{0}' object(s) {1} of {2}", worksheetName, currentCount, totalCount)
      CleanUpDuplicate(duplicate, duplicateMap(duplicate), worksheet)
    Next
  End Sub

  ''' <summary>
  ''' Looks up a pivot table on this sheet under the old ID. If one is found, its Tag is set to the
  ''' range name built from the new ID and its pivot cache is reset.
  ''' </summary>
  Private Sub CleanUpDuplicate(uniqueId As String, newUniqueId As String, worksheet As IWorksheet)
    Using nameManager As New NameManager(uniqueId, worksheet.Application)

      nameManager.Worksheet = worksheet 'renaming applies the name to the workbook from what I can tell.  this is the only way to correct the afflicted pivot tables.

      Dim pivotTable = PivotTableHelpers.GetPivotTable(uniqueId, worksheet)
      If pivotTable IsNot Nothing Then
        Using newNameManager As New NameManager(newUniqueId, worksheet)
          pivotTable.Tag = newNameManager.PivotTableRangeName
        End Using
        Dim xdifPivotTable = New PivotTable(newUniqueId, worksheet.Application)
        xdifPivotTable.ResetPivotCache()
      End If

    End Using
  End Sub
#End Region


End Class
End Namespace
