Imports System.Text.RegularExpressions
Imports ADODB
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight

    ''' <summary>
    ''' This pivot table is fed by an in-memory ADODB recordset built from the query result. Its
    ''' workbook connection is named "Insight" + UniqueId.
    ''' </summary>
    Public Class PivotTable
        Inherits DataListBase

#Region " Constructors "
        ''' <summary>
        ''' DestinationRange comes from the names saved by NameManager for this UniqueId.
        ''' </summary>
        Public Sub New(ByVal uniqueId As String, ByVal application As IApplication)
            MyBase.New(uniqueId, application, False)

            'ListObject must be named 'Insight' + UniqueId
            ConnectionName = "Insight" + UniqueId

            ' now get an object for the name manager and load the data
            Using nm As New NameManager(uniqueId, application)
                'set the DestinationRange to start at the top left of the List
                Me.DestinationRange = nm.GetDestinationRange
            End Using

            'Assign a default range for the purposes of doing things like finding the workbook the object is in.
            'Note that it will have a different offset for a pivottable, but that's ok
            Me.StartingCell = Me.DestinationRange.Cells(1, -1)

        End Sub

        Public Sub New(ByVal startingCell As IRange, ByVal list As List, objectType As XDIFObjectType)
            MyBase.New(startingCell, list, objectType)

            ' This uses the same connection name rule as the other constructor.
            ConnectionName = "Insight" + Me.UniqueId
            Me.XDIFObject = list
        End Sub

#End Region

#Region " Properties & Fields "

        Public Overrides ReadOnly Property NumRowsDifference As Integer
            Get
                If ExecutionResult IsNot Nothing Then
                    Select Case ObjectType
                        Case XDIFObjectType.PivotFields
                            ' An empty result still counts as one row. With 0 rows and a 5-row
                            ' destination, the result is 1 - 5 = -4.
                            Return Math.Max(ExecutionResult.Rows.Count, 1) - DestinationRange.RowCount
                        Case XDIFObjectType.List
                            ' Lists compare the row count against the destination's column count.
                            Return Math.Max(ExecutionResult.Rows.Count, 1) - DestinationRange.ColumnCount
                    End Select
                Else
                    ' Any other object type falls out of the Select, so the getter returns the
                    ' Integer default, 0.
                    Return 0
                End If
            End Get
        End Property

        Public Property TableRange As IRange

        Private Property ConnectionName As String

#End Region

#Region " Functionality "

        ''' <summary>
        ''' Builds a pivot table according to the object's XDIF
        ''' </summary>
        Public Overrides Function Build() As IRange

            'Group items can be different for some fields. For PivotTables there is a maximum of one Group allowed (just make the grouping assignment in a loop)

            SelectedItems.ValidateAggregates(ObjectType)

            'the destination range (for resizing) is now the full range of the pivot table

            ' PivotTable creation and update 
            If IsNew Then
                ' A new table cannot be inserted on a protected sheet or while two or more sheets
                ' are selected.
                If Worksheet.ProtectContents Then
                    Throw New InsightException(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Pivot_Into_Protected_Sheet"))
                End If

                If Application.ActiveWindow.SelectedSheets.HasAtLeast(2) Then
                    Throw New InsightException(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Pivot_Group_Edit_Mode"))
                End If

                InsertPivotTable()
            Else
                ' Updating a table also requires an unprotected sheet.
                If Worksheet.ProtectContents Then
                    Throw New InsightException(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Edit_Pivot_On_Protected_Sheet"))
                End If

                UpdatePivotTable()
            End If

            ' outside of this all the usual stuff for lists (setting up the name manager for the pivot table, scheduling etc...
            Return Nothing

        End Function

        ''' <summary>
        ''' This override does nothing, so pivot tables get no list style.
        ''' </summary>
        Public Overrides Sub ApplyStyle()
        End Sub

        <Obsolete("Handled on base object now")>
        Public Overrides Sub SaveDefinition()

            ' add a name for the pivot table
            DestinationRange.Worksheet.Names.Add(Me.NameManager.PivotTableRangeName, TableRange, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            MyBase.SaveDefinition()

        End Sub

        Public Overrides Function Delete(ByVal worksheet As IWorksheet, Optional clearData As Boolean = True) As Boolean
            Dim app As IApplication = worksheet.Application
            Dim asm As New ExcelStateManager

            Try
                ' Manual state is restored in the outer Finally, even when removal throws.
                asm.SetToManual()

                ' Delete / clear any user generated ListObject
                RemoveAssociatedListObjects()

                Try


                    If clearData Then

                        ' Call Delete on the workbook connection
                        PivotTableHelpers.GetPivotTable(UniqueId).PivotCache().WorkbookConnection.Delete()

                        ' Now call Clear, which will remove the pivot cache
                        Clear()

                    Else

                        ' Without clearData, the pivot table is replaced in place by its values
                        ' and number formats.
                        DestinationRange.Copy(Nothing)
                        DestinationRange.PasteSpecial(XlPasteType.xlPasteValuesAndNumberFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                        ' This clears the copy marquee left by the Copy above.
                        app.CutCopyMode = False

                    End If

                    ' Show failure warning
                    Dim msg As String = "An error occurred removing the {0} '{1}' - {2} "
                    ' The warning is shown after either branch when a refresh error was recorded.
                    If RefreshErrorsoccurred Then
                        InsightMsgBox.Show(String.Format(msg, XDIFObject.GetTypeDescription(), XDIFObject.Description, "could not clear the value for at least one cell. "))
                    End If

                Finally
                    ' Object names are removed even if clearing or pasting failed.
                    NameManager.DeleteObjectNames(UniqueId, Application)
                End Try

            Finally
                asm.RestoreState()
            End Try

            ' This always returns True. Failures surface only as exceptions.
            Return True
        End Function

        ''' <summary>
        ''' This re-runs the query and points the existing pivot table at a new external cache
        ''' holding the fresh recordset.
        ''' </summary>
        Public Sub ResetPivotCache()

            Using asm As New ExcelStateManager With {.SwitchSheetsOnRestore = True}

                asm.SetToManual()

                MyBase.ExecuteQuery(SelectedItems, SortItems, FilterItems)

                ' Create a new pivot cache based on the worksheet data
                Dim cache As IPivotCache = Application.ActiveWorkbook.PivotCaches.Create(XlPivotTableSourceType.xlExternal, Nothing, Nothing)

                ' Set the cache by adding a recordest of the data
                cache.RecordSet = GetRecordSet()

                ' Create a temporary worksheet to hold the data
                Dim tempSheet As IWorksheet = Worksheet.Parent.Worksheets.Add(Nothing, Nothing, -1)
                ' The temporary pivot table gives the new cache a table that uses it before the
                ' target is repointed. The sheet is deleted only after CacheIndex has switched.
                cache.CreatePivotTable(tempSheet.Cells(1, 0), Nothing, False, Nothing)

                ' Set the cache index on the target pivot table to point to the temporary pivot cache
                PivotTableHelpers.GetPivotTable(UniqueId).CacheIndex = cache.Index

                ' Set the cache connection name so it can be deleted
                cache.WorkbookConnection.Name = ConnectionName

                ' Delete the temp worksheet
                tempSheet.Delete()

                asm.RestoreState()
            End Using


        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' The table is first created on a cache holding only the schema, so tabular layout, field
        ''' order, formats and subtotals are applied without data. The full recordset is swapped in
        ''' afterwards.
        ''' </summary>
        Private Sub InsertPivotTable()

            Dim rs As Recordset = GetRecordSet()

            ' This recordset carries the schema only and no rows.
            Dim rsNoData As Recordset = GetRecordSet(False)

            Dim xlPivotCache As IPivotCache
            xlPivotCache = StartingCell.Worksheet.Parent.PivotCaches.Create(XlPivotTableSourceType.xlExternal, Nothing, Nothing)
            xlPivotCache.RecordSet = rsNoData

            ' default the name to the name of the report.
            Dim pvtTableName As String = GetValidPivotTableName(XDIFObject.Name)

            'add the empty pivot table 
            Dim pvt As IPivotTable = xlPivotCache.CreatePivotTable(StartingCell, pvtTableName, False, Nothing)

            ' turn on Manual Update as automatic updates cause refresh errors.
            pvt.ManualUpdate = True

            ' add the necessary ListObject tag to make sure that the pivot table is automatically copied and deleted
            pvt.Tag = Me.NameManager.PivotTableRangeName

            ' set the cache connection name so it can be deleted
            pvt.PivotCache().WorkbookConnection.Name = ConnectionName

            ' Allow repeat labels - XL 2010 and later only
            If ExcelHelpers.GetExcelVersion(pvt.Application) >= 14 Then
                pvt.RepeatAllLabels(XLPivotFieldRepeatLabels.xlRepeatLabels)
            End If

            'If it's a Pivot Table
            If ObjectType = XDIFObjectType.PivotTable Then
                pvt.HasAutoFormat = False
                pvt.EnableFieldList = False

                'Configure Report Layout
                SetTabularDefaults(pvt)
                ' The ascending sort is applied before data arrives. It is switched to manual
                ' after SetShowDetail, below.
                SetRowFieldsAutoSort(pvt, xlSortOrder.xlAscending)
                OrganiseFields(pvt, False)
                SetFormats(pvt)
                SetSubtotals(pvt)
            Else
                ' Types other than PivotTable get only the tabular row layout.
                pvt.RowAxisLayout(XLRowLayoutType.xlTabularRow)
            End If

            'Add records to the new pivot table and refresh it.
            Dim pvtCache As IPivotCache = pvt.PivotCache()
            ' Records go in only after the layout work. Show-detail and the manual sort below must
            ' come after this refresh.
            pvtCache.RecordSet = rs
            pvtCache.Refresh()

            'Pivottable additional settings can only be done after records are added, otherwise Excel gives an error
            If ObjectType = XDIFObjectType.PivotTable Then

                'Set up the Show in Outline form for the Columns with "Show Details"
                SetShowDetail(pvt)

                'Outline form and Show Details values have been set, can now set sort order (if we do this earlier, Excel gives error "This operation is not allowed for PivotRows fields with a computed TotalDataField")
                SetRowFieldsAutoSort(pvt, xlSortOrder.xlManual)
            End If

            'update back complete object
            pvt.ManualUpdate = False

            ' TableRange2 includes page fields, so later resizing and column widths cover the
            ' whole table.
            Me.DestinationRange = pvt.TableRange2
            Me.TableRange = pvt.TableRange2

            ' set column widths
            Me.SetRangeColumnWidths(Me.TableRange)

            ' now fix up the first column header, which has to be modified manually
            If ObjectType = XDIFObjectType.PivotTable Then
                FixFirstColumnHeader(pvt)
            End If

        End Sub

        Private Sub FixFirstColumnHeader(ByVal pivotTable As IPivotTable)

            ' A one-row table has no header cell to fix.
            If Me.DestinationRange.RowCount > 1 Then
                ' the top left cell will be fixed by looping through the fields in the pivot table to see which is first
                For Each f As IPivotField In pivotTable.PivotFields()
                    If f.Position = 1 Then
                        Try
                            ' This writes the field name into the top-left label of the field at
                            ' position 1. A failure is ignored, and the loop stops at the first
                            ' match.
                            f.LabelRange.Cells(1, -1).Value(XlRangeValueDataType.xlRangeValueDefault) = f.Name
                        Catch
                            ' we just won't bother
                        End Try
                        Exit For
                    End If
                Next
            End If

        End Sub

        Private Sub UpdatePivotTable()

            Dim rs As Recordset = GetRecordSet()

            ' Updates find the existing table by UniqueId on this worksheet and throw if it is
            ' gone.
            Dim pivotTable As IPivotTable = PivotTableHelpers.GetPivotTable(UniqueId, Me.Worksheet)
            ' exit if we can't find the pivot table 
            If pivotTable Is Nothing Then
                Throw New InsightException($"Error updating the Pivot Table '{List.DisplayName}': Cannot find Pivot Table to update")
            End If

            ' turn on Manual Update as automatic updates cause refresh errors.
            pivotTable.ManualUpdate = True

            ' add the necessary ListObject tag to make sure that the pivot table is automatically copied and deleted
            pivotTable.Tag = Me.NameManager.PivotTableRangeName

            ' Update cache
            Using pvtCache As IPivotCache = pivotTable.PivotCache()
                ' The connection is renamed on every update so it keeps the name "Insight" +
                ' UniqueId.
                pvtCache.WorkbookConnection.Name = ConnectionName
                pvtCache.RecordSet = rs
                pvtCache.Refresh()

            End Using

            'Set the view below only for perissible reports
            If ObjectType = XDIFObjectType.PivotTable Then
                SetTabularDefaults(pivotTable)
                OrganiseFields(pivotTable, True)
                ' On update, formats are applied only to fields added since the original
                ' selection.
                SetFormats(pivotTable, True)
                SetSubtotals(pivotTable)
                SetShowDetail(pivotTable)

            End If

            'update back complete object
            pivotTable.ManualUpdate = False

            Me.DestinationRange = pivotTable.TableRange2
            Me.TableRange = pivotTable.TableRange2

            If ObjectType = XDIFObjectType.PivotTable Then
                FixFirstColumnHeader(pivotTable)
            End If

        End Sub


        ''' <summary>
        ''' All row-field subtotals are cleared first. Automatic subtotals (index 1) are then turned
        ''' back on only for grouped items.
        ''' </summary>
        Private Sub SetSubtotals(pivotTable As IPivotTable)

            If pivotTable Is Nothing Then
                Throw New ArgumentNullException(NameOf(pivotTable))
            End If

            If Me.SelectedItems IsNot Nothing Then
                'First Clear earlier Subtotals
                Me.ClearSubtotals(pivotTable)

                For Each item As SelectItem In Me.SelectedItems.GetGroupedItems
                    For Each pivotField As IPivotField In pivotTable.PivotFields()
                        If pivotField.Name = item.ColumnAlias Then
                            pivotField.Subtotals(1) = True
                        End If
                    Next
                Next
            End If
        End Sub

        Private Sub SetShowDetail(pivotTable As IPivotTable)

            If pivotTable Is Nothing Then
                Throw New ArgumentNullException(NameOf(pivotTable))
            End If

            If Me.SelectedItems IsNot Nothing Then

                For Each item As SelectItem In Me.SelectedItems.GetGroupedItems
                    Using allRowFields As IPivotFields = pivotTable.RowFields
                        Dim rowFieldCount As Integer = allRowFields.Count
                        For j As Integer = 0 To rowFieldCount - 1
                            ' The last row field is never given a ShowDetail value. With three row
                            ' fields, only the first two are compared against the grouped item.
                            If j < rowFieldCount - 1 Then
                                Using pvtField As IPivotField = allRowFields.Item(j)

                                    If pvtField.Name = item.ColumnAlias Then
                                        pvtField.ShowDetail = item.ShowDetail
                                    End If

                                End Using
                            End If
                        Next
                    End Using
                Next
            End If
        End Sub

        Private Sub ClearSubtotals(pivotTable As IPivotTable)
            If pivotTable Is Nothing Then
                Throw New ArgumentNullException(NameOf(pivotTable))
            End If

            'Loop throught all PivotFields
            For Each pivotField As IPivotField In pivotTable.PivotFields()
                'If this PivotField is a RowField then Uncheck Subtotals
                If pivotField.Orientation = XlPivotFieldOrientation.xlRowField Then
                    ' Only try firstsubtotal =false if it is true
                    ' otehrwise people with trailing subtotalls get an error.
                    ' not sure on outcome of the below as it depends if you error or not. 
                    ' if break on exceptions is true, you get a stop, otherwise it sets it all to false. 
                    Try
                        ' Turning the first subtotal on before turning it off avoids an error for
                        ' fields that carry trailing subtotals. A COMException here is swallowed
                        ' only while Subtotals(1) still reads False; in any other state it
                        ' propagates.
                        pivotField.Subtotals(1) = True
                    Catch ex As System.Runtime.InteropServices.COMException When Not pivotField.Subtotals(1)
                    End Try

                    pivotField.Subtotals(1) = False
                End If
            Next
        End Sub

        ''' <summary>
        ''' This is a snapshot of a field's settings, kept so the field can be re-created or
        ''' re-shown later.
        ''' </summary>
        Private Structure CalculatedField
            Public Property Name As String
            Public Property SourceName As String
            Public Property Formula As String
            Public Property Position As Integer
            Public Property Calculation As xlPivotFieldCalculation
            Public Property NumberFormat As String
            Public Property [Function] As XlConsolidationFunction
        End Structure

        ''' <summary>
        ''' Item1 holds calculated fields that were deleted along with their formulas, for
        ''' re-creation. Item2 holds visible data fields that were set to hidden. ShowDataFields
        ''' reverses both.
        ''' </summary>
        Private Function HideVisibleDataFields(pivotTable As IPivotTable) As Tuple(Of IEnumerable(Of CalculatedField), IEnumerable(Of CalculatedField))

            'PivotTable Technical details:
            'Calculated Fields (Calculated but NOT shown in the PivotTable Data Fields): pivotTable.CalculatedFields()
            'Data Fields (Calculated and shown in the PivotTable Fields List): pivotTable.DataFields
            Dim dataFields As IPivotFields = pivotTable.DataFields

            '~~~~~~~~In the PivotTable fields list

            '1. Calculated Fields
            'Operations:
            '1. Remove from Calculated Fields and add them to Data Fields
            '2. alter their column position in the Data Fields collection

            '2.Data Fields
            'Operations:
            '3. Make sure their column position in the Data Fields collection match the original field order

            Dim dataFieldNames As List(Of String) = dataFields.Select(Function(f) f.SourceName).ToList
            Dim newTotalDataFields As New List(Of CalculatedField)
            Dim allCalcFields As ICalculatedFields = pivotTable.CalculatedFields()

            'Loop through all Calculated Fields and Move to the Data Fields
            For d As Integer = allCalcFields.Count() - 1 To 0 Step -1

                'Calculated Field
                Dim calcField As IPivotField = pivotTable.CalculatedFields()(d)

                'Data Field
                Dim matchingDataField As IPivotField = dataFields.FirstOrDefault(Function(f) f.SourceName = calcField.SourceName)

                If matchingDataField IsNot Nothing Then
                    If matchingDataField.Orientation = XlPivotFieldOrientation.xlDataField Then

                        'cal field index with the Data Fields
                        Dim calcFieldPosition As Integer = dataFieldNames.FindIndex(Function(item) item = calcField.SourceName)

                        'Create new object to capture data
                        Dim newField As New CalculatedField With {
                            .Position = calcFieldPosition + 1
                        }

                        ' Each property is read on its own, so one failing COM read leaves only
                        ' that member at its default.
                        Try
                            newField.SourceName = calcField.SourceName
                        Catch ex As System.Runtime.InteropServices.COMException
                        End Try

                        Try
                            newField.Formula = calcField.Formula
                        Catch ex As System.Runtime.InteropServices.COMException
                        End Try

                        Try
                            newField.Function = calcField.Function
                        Catch ex As System.Runtime.InteropServices.COMException
                        End Try

                        'Add new object
                        newTotalDataFields.Add(newField)

                        'Remove from Calculated Fields Object
                        calcField.Delete()
                        ' The data fields collection is re-read after every delete so the next
                        ' match sees the current table.
                        dataFields.Dispose()
                        dataFields = pivotTable.DataFields
                    End If
                End If
            Next

            'Create new object to hold Calculated Fields
            Dim CalculatedFieldsToMove As New List(Of CalculatedField)

            For Each pvtField As IPivotField In dataFields
                'Check if the field is visible in Excel
                If pvtField.Orientation = XlPivotFieldOrientation.xlDataField Then


                    Dim calcFieldPosition As Integer = dataFieldNames.FindIndex(Function(item) item = pvtField.SourceName)

                    'Capture the Calc field object
                    Dim newField As New CalculatedField With {
                        .SourceName = pvtField.SourceName,
                        .Position = calcFieldPosition + 1,
                        .Calculation = pvtField.Calculation,
                        .NumberFormat = pvtField.NumberFormat,
                        .Function = pvtField.Function,
                        .Name = pvtField.Name
                    }

                    'Add to the new final collection
                    CalculatedFieldsToMove.Add(newField)
                    'This Data Field shoudl disappear from the ListFields, as in the original file it will be a CalculatedField (not DataField)
                    pvtField.Orientation = XlPivotFieldOrientation.xlHidden

                End If
            Next

            allCalcFields.Dispose()
            dataFields.Dispose()

            Return Tuple.Create(Of IEnumerable(Of CalculatedField), IEnumerable(Of CalculatedField))(newTotalDataFields, CalculatedFieldsToMove)

        End Function

        Private Sub ShowDataFields(pivotTable As IPivotTable, hiddenDataFields As Tuple(Of IEnumerable(Of CalculatedField), IEnumerable(Of CalculatedField)))

            Dim moveBackToCalcFields = hiddenDataFields.Item1
            Dim addToDataFields = hiddenDataFields.Item2

            Dim calcFields As ICalculatedFields = pivotTable.CalculatedFields()

            For Each field In moveBackToCalcFields
                calcFields.Add(field.SourceName, field.Formula, False).Orientation = XlPivotFieldOrientation.xlDataField
            Next

            For Each pvtField As IPivotField In pivotTable.PivotFields()

                If addToDataFields.Where(Function(item) item.SourceName = pvtField.SourceName).Count > 0 Then
                    Dim calc = addToDataFields.FirstOrDefault(Function(item) item.SourceName = pvtField.SourceName)

                    pvtField.Orientation = XlPivotFieldOrientation.xlDataField
                    pvtField.Calculation = calc.Calculation
                    pvtField.NumberFormat = calc.NumberFormat
                    pvtField.Function = calc.Function
                    pvtField.Name = calc.Name

                End If

            Next

            ' CalculatedField is a structure, so Union drops entries only when every member is
            ' equal.
            Dim allCalculateFields = moveBackToCalcFields.Union(addToDataFields)

            For Each calcField In allCalculateFields

                Dim field As IPivotField = pivotTable.DataFields.FirstOrDefault(Function(item) item.SourceName = calcField.SourceName)

                ' A stored position is applied only while it is within the current number of data
                ' fields.
                If field IsNot Nothing AndAlso calcField.Position <= pivotTable.DataFields.Count Then
                    field.Position = calcField.Position
                End If

            Next

            calcFields.Dispose()

        End Sub

        Private Sub SetFormats(pivotTable As IPivotTable)
            SetFormats(pivotTable, False)
        End Sub

        Private Sub SetFormats(pivotTable As IPivotTable, onlyNew As Boolean)

            'RowFields (Grouped)
            For Each pivotField As IPivotField In pivotTable.RowFields
                SetFormat(pivotField, onlyNew)
            Next

            'DataFields (Aggregate)
            For Each pivotField As IPivotField In pivotTable.DataFields
                SetFormat(pivotField, onlyNew)
            Next

        End Sub

        Private Sub SetFormat(pivotField As IPivotField, onlyNew As Boolean)

            Dim item As SelectItem = Me.SelectedItems.Find(Function(si) si.ColumnAlias = pivotField.SourceName)

            If item IsNot Nothing Then

                ' With onlyNew set, only fields absent from OriginalSelectItems are formatted.
                ' When OriginalSelectItems is Nothing, every field counts as new.
                If Not onlyNew OrElse (Me.OriginalSelectItems Is Nothing OrElse Me.OriginalSelectItems.FirstOrDefault(Function(i) i.ColumnAlias = item.ColumnAlias) Is Nothing) Then

                    If Not String.IsNullOrWhiteSpace(item.Column.FormatString) Then
                        'Set the Number Format for the PivotField
                        Try
                            ' A format Excel rejects is ignored, and the field keeps its previous
                            ' format.
                            pivotField.NumberFormat = item.Column.FormatString
                        Catch ex As Exception
                        End Try
                    End If

                End If



            End If

        End Sub

        Private Sub SetTabularDefaults(pivotTable As IPivotTable)
            SetTabularDefaults(pivotTable, False)
        End Sub

        Private Sub SetTabularDefaults(pivotTable As IPivotTable, onlyNew As Boolean)

            'Deactivate PivotTable drill-down indicators (no useful functionality to the used, pollutes the pivot table presentation - See DEVPROJ-3184)
            pivotTable.ShowDrillIndicators = Not Me.SelectedItems.All(Function(si) si.ShowDetail)

            'Band style default (Banded Rows)
            pivotTable.ShowTableStyleRowHeaders = False

            'Set Hidden Fields with default Report Layout and Blank Rows
            For Each pvtField As IPivotField In pivotTable.HiddenFields

                ' With onlyNew set, fields are changed only when OriginalSelectItems exists and
                ' lacks them. In SetFormat, a missing OriginalSelectItems counts every field as
                ' new instead.
                If Not onlyNew OrElse (Me.OriginalSelectItems IsNot Nothing AndAlso Me.OriginalSelectItems.FirstOrDefault(Function(x) x.ColumnAlias = pvtField.SourceName) Is Nothing) Then

                    ' Calculated fields are never moved to the row area.
                    If pivotTable.CalculatedFields().FirstOrDefault(Function(x) x.SourceName = pvtField.SourceName) Is Nothing Then
                        With pvtField
                            .Orientation = XlPivotFieldOrientation.xlRowField
                            .LayoutForm = XLLayoutForm.xlTabular
                            ' Toggling through True before False, as ClearSubtotals does, leaves
                            ' the field with no subtotal.
                            .Subtotals(1) = True
                            .Subtotals(1) = False
                        End With
                    End If

                End If

            Next

        End Sub

        Private Sub SetRowFieldsAutoSort(pivotTable As IPivotTable, sortOrder As xlSortOrder)

            For Each pvtField As IPivotField In pivotTable.RowFields
                ' Each row field is sorted by its own source name.
                pvtField.AutoSort(sortOrder, pvtField.SourceName, Nothing, Nothing)
            Next

        End Sub

        ' function sets pivottable field order from selected items, and also total fields order
        Private Sub OrganiseFields(pivotTable As IPivotTable, update As Boolean)

            ' MOVE THROUGH THE ORIGINAL SELECTED ITEMS AND SET GROUPS
            For index As Integer = 1 To SelectedItems.Count
                ' A row field's position is compared with the item's place in the whole
                ' SelectedItems list, aggregates included. For example, in [Region, Sum(Sales),
                ' Product], Product is expected at position 3.
                Dim item As SelectItem = SelectedItems.Item(index - 1)

                ' We are here only allowing one group (item.Group)
                If item.IsAggregate() And item.Visible Then

                    ' ADD/MODIFY THE COLUMN, ITS POSITION AND FUNCTION TO PIVOT TABLE
                    Dim pvtFunction As XlConsolidationFunction = GetXlConsolidationFunction(item.Group)

                    Dim newColumn As IPivotField = pivotTable.DataFields.GetBySourceName(item.ColumnAlias)

                    'If PivotTable has the DataField, then set the function (aggregation)
                    If newColumn Is Nothing Then
                        ' When Nothing is passed as the caption, Excel chooses the data field's
                        ' caption.
                        pivotTable.AddDataField(pivotTable.PivotFields()(item.ColumnAlias), Nothing, pvtFunction)
                    Else
                        'Update the function
                        If newColumn.Function <> pvtFunction Then
                            newColumn.Function = pvtFunction
                        End If
                    End If

                    ' IF NOT A VISIBLE AGGREGATE, ENSURE IT IS NOT A DATA FIELD (otherwise pivot table would look bad at next refresh)
                Else
                    ' This may be Nothing when the pivot cache has no field with this alias.
                    Dim column As IPivotField = pivotTable.PivotFields().GetBySourceName(item.ColumnAlias)

                    If column IsNot Nothing Then

                        'Visible field, should be in the right position
                        'Check position - potential multi-user edit complication
                        If column.Position <> index Then
                            'Put back to original (pivottable move)
                            column.Orientation = XlPivotFieldOrientation.xlRowField
                            column.Position = index
                        End If

                    End If

                    Dim dataField As IPivotField = pivotTable.DataFields.GetBySourceName(item.ColumnAlias)

                    If dataField IsNot Nothing Then
                        ' This removes the item from the data area but leaves its row-field entry
                        ' in place.
                        dataField.Orientation = XlPivotFieldOrientation.xlHidden
                    End If
                End If

            Next

            ' On update, visible aggregates are re-positioned as data fields 1..n in selection
            ' order.
            If update Then

                'return the collection to group by items
                Dim groupedItems = SelectedItems.Where(Function(si) si.Visible AndAlso si.IsAggregate()).ToList

                ' Now loop through the grouped items in selected items object and set position
                For position As Integer = 1 To groupedItems.Count

                    ' The lookup assumes each visible aggregate already exists as a data field.
                    Dim selectitem As SelectItem = groupedItems(position - 1)

                    ' This should find the exact item and set its corresponding position equals to the index
                    pivotTable.DataFields.GetBySourceName(selectitem.ColumnAlias).Position = position

                Next

            End If

        End Sub

        ''' <summary>
        ''' The result is the name followed by the next two-digit counter among this sheet's pivot
        ''' tables, matched case-insensitively. Given "Sales01" and "Sales02", it returns "Sales03";
        ''' with no match, "Sales01".
        ''' </summary>
        Private Function GetValidPivotTableName(name As String) As String

            Dim regex As String = "\b(" & Text.RegularExpressions.Regex.Escape(If(name, String.Empty)) & ")(\d{2,2})\b"
            Dim nameRegex As New Regex(regex, RegexOptions.IgnoreCase)

            Dim methods = From item In Me.Worksheet.PivotTables()
                          Where nameRegex.IsMatch(item.Name)
                          Order By item.Name
                          Select itemName = item.Name

            Dim i As Integer = 0
            ' Names are sorted as text. Because the suffix is exactly two digits, the last one is
            ' the highest.
            If methods.Count > 0 Then
                Integer.TryParse(nameRegex.Match(methods.Last).Groups(2).Value, i)
            End If

            Return name + (i + 1).ToString("00")

        End Function

        ' Returns Microsoft consolidation function depending on grouping options
        Private Function GetXlConsolidationFunction(grouping As String) As XlConsolidationFunction
            ' Any other grouping string, including Nothing, returns this default. Matching is
            ' case-sensitive.
            Const defaultValue As XlConsolidationFunction = XlConsolidationFunction.xlUnknown

            Dim result As XlConsolidationFunction = defaultValue

            Select Case grouping
                Case "Average", "Avg"
                    result = XlConsolidationFunction.xlAverage
                Case "Count"
                    result = XlConsolidationFunction.xlCount
                Case "Max"
                    result = XlConsolidationFunction.xlMax
                Case "Min"
                    result = XlConsolidationFunction.xlMin
                Case "Sum"
                    result = XlConsolidationFunction.xlSum
            End Select

            Return result

        End Function

        Private Function GetRecordSet() As Recordset
            Return GetRecordSet(True)
        End Function

        Private Function GetRecordSet(includeRows As Boolean) As Recordset
            Return ConvertToADODBRecordSet(GetDataTableToInsert(), includeRows)
        End Function

        ''' <summary>
        ''' The recordset is fabricated with a client-side static cursor and no connection. Fields
        ''' must be appended before Open.
        ''' </summary>
        Private Function ConvertToADODBRecordSet(table As Data.DataTable, includeRows As Boolean) As Recordset
            Dim recordset As ADODB.Recordset = New ADODB.RecordsetClass

            Try
                ' must turn cursor on 
                recordset.CursorLocation = ADODB.CursorLocationEnum.adUseClient

                ' set the cursor type now
                recordset.CursorType = ADODB.CursorTypeEnum.adOpenStatic

                ' set up the schema
                Dim fields As ADODB.Fields = recordset.Fields

                ' populate the schema.
                For Each col As DataColumn In table.Columns
                    ' Every field is nullable, so DBNull values from the table can be stored.
                    fields.Append(
                                col.ColumnName,
                                GetADODBType(col.DataType),
                                col.MaxLength,
                                ADODB.FieldAttributeEnum.adFldIsNullable)
                Next

                ' now open the recordset
                recordset.Open(, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, 0)

                ' add all the data if required
                If includeRows Then
                    Dim r As DataRow
                    For Each r In table.Rows
                        recordset.AddNew()
                        For i As Integer = 0 To table.Columns.Count - 1
                            ' Values are assigned by ordinal, which relies on fields being
                            ' appended in DataColumn order.
                            fields(i).Value = r.Item(i)
                        Next
                    Next

                End If

            Catch e As Exception
                Trace.WriteLine(e.Message, "Error")
                Throw New Exception("Error converting data table", e)
            End Try

            Return recordset

        End Function

        Private Function GetADODBType(ByRef type As System.Type) As ADODB.DataTypeEnum
            Try
                ' Types are matched by full name. Decimal maps to currency, and String or any
                ' unlisted type becomes a variable-length Unicode string.
                Select Case type.UnderlyingSystemType.ToString
                    Case "System.Boolean"
                        Return DataTypeEnum.adBoolean
                    Case "System.Byte"
                        Return DataTypeEnum.adUnsignedTinyInt
                    Case "System.Char"
                        Return DataTypeEnum.adChar
                    Case "System.DateTime"
                        Return DataTypeEnum.adDate
                    Case "System.Decimal"
                        Return DataTypeEnum.adCurrency
                    Case "System.Double"
                        Return DataTypeEnum.adDouble
                    Case "System.Int16"
                        Return DataTypeEnum.adSmallInt
                    Case "System.Int32"
                        Return DataTypeEnum.adInteger
                    Case "System.Int64"
                        Return DataTypeEnum.adBigInt
                    Case "System.SByte"
                        Return DataTypeEnum.adTinyInt
                    Case "System.Single"
                        Return DataTypeEnum.adSingle
                    Case "System.UInt16"
                        Return DataTypeEnum.adUnsignedSmallInt
                    Case "System.UInt32"
                        Return DataTypeEnum.adUnsignedInt
                    Case "System.UInt64"
                        Return DataTypeEnum.adUnsignedBigInt
                    Case Else
                        Return DataTypeEnum.adVarWChar
                End Select

            Catch e As Exception
                Throw New Exception(e.Message)
            End Try

        End Function

#End Region

    End Class

End Namespace
