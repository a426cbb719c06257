Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' The add-in's list, table and pivot table jobs behind the ribbon, the context menus and the
    ''' object manager: insert an object from the configuration, edit its parameters, columns and
    ''' options, reset, delete and migrate it. The data objects of the core library do the work;
    ''' this picks the object, asks the user through the arguments dialogs and reports failures.
    ''' Edits end by calling back with "OK", "Cancel" or "Error".
    ''' </summary>
    Friend NotInheritable Class ListAndTableFunctions

        Private Sub New()
        End Sub

#Region " Insert "

        ''' <summary>
        ''' Inserts a list at its starting cell once the user has given its parameters. The ribbon's
        ''' vertical and horizontal lists (and the object manager's column and row lists) are built
        ''' as lists with a header row or a header column.
        ''' </summary>
        Friend Shared Sub InsertList(list As DataList)
            If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))

            list.ObjectType = GetListBuildType(list.ObjectType)
            EditWithDialog(list, New ArgumentsDialogValues(list.ObjectType, list.XDIFObject),
                           Sub(values) list.BuildAndSave(values.Options), Nothing,
                           String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_List"), list.XDIFObject.DisplayName))
        End Sub

        ''' <summary>
        ''' Inserts a pivot table (or a flattened pivot table) at its starting cell.
        ''' </summary>
        Friend Shared Sub InsertPivotTable(pivotTable As PivotTable, objectType As XDIFObjectType)
            If pivotTable Is Nothing Then Throw New ArgumentNullException(NameOf(pivotTable))

            pivotTable.ObjectType = objectType
            EditWithDialog(pivotTable, New ArgumentsDialogValues(objectType, pivotTable.XDIFObject),
                           Sub(values) pivotTable.BuildAndSave(values.Options), Nothing,
                           String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_List"), pivotTable.XDIFObject.DisplayName))
        End Sub

        ''' <summary>
        ''' Inserts the configured list by name as a validation list at the active cell.
        ''' </summary>
        Friend Shared Sub InsertValidationList(listName As String)
            Dim list As Configuration.List = ListManager.Lists(listName)
            If list Is Nothing Then
                Throw New InsightException(String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_List"), listName))
            End If

            Dim validation As New DataValidation(ExcelProviders.Application.ActiveCell, list, XDIFObjectType.ValidationList)
            EditWithDialog(validation, New ArgumentsDialogValues(XDIFObjectType.ValidationList, list),
                           Sub(values) validation.BuildAndSave(values.Options), Nothing,
                           String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_List"), list.DisplayName))
        End Sub

        ''' <summary>
        ''' Inserts a table at its starting cell: through the arguments dialog, or at once with the
        ''' table's default parameter values. Returns "" once under way, or #N/A when the table
        ''' named has no definition.
        ''' </summary>
        Friend Shared Function InsertTable(table As DataTable, showDialog As Boolean) As String
            If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
            If table.XDIFObject Is Nothing Then Return "#N/A"

            Dim values As New ArgumentsDialogValues(XDIFObjectType.Table, table.XDIFObject)
            If showDialog Then
                EditWithDialog(table, values, Sub(v) BuildTable(table, v.Options), Nothing,
                               ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_Table"))
            Else
                Using stateManager As New ExcelStateManager
                    stateManager.SetToManual()
                    Try
                        table.ExecuteQuery()
                        BuildTable(table, values.Options)
                    Finally
                        stateManager.RestoreFromManual()
                    End Try
                End Using
            End If

            Return ""
        End Function

#End Region

#Region " Update "

        Friend Shared Sub UpdateList(list As DataList, application As IApplication, callback As Action(Of String))
            If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))

            EditWithDialog(list, LoadValues(list, application), Sub(values) list.BuildAndSave(values.Options), callback,
                           String.Format(ResourceHelper.GetString("Messages\Refresh", "Refresh_Failed_Detail"), list.UserDefinedName, list.Worksheet.Name, list.DestinationRange.Address(False, False, XlReferenceStyle.xlA1, False, Nothing)))
        End Sub

        Friend Shared Function UpdateTable(table As DataTable, callback As Action(Of String)) As String
            If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))

            EditWithDialog(table, LoadValues(table, ExcelProviders.Application), Sub(values) BuildTable(table, values.Options), callback,
                           ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_Table"))
            Return ""
        End Function

        Friend Shared Sub UpdatePivotTable(pivotTable As PivotTable, callback As Action(Of String))
            If pivotTable Is Nothing Then Throw New ArgumentNullException(NameOf(pivotTable))
            ' Excel refuses to change a pivot table on a protected sheet; say so before asking.
            If pivotTable.Worksheet.ProtectContents Then
                Throw New InsightException(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Edit_Pivot_On_Protected_Sheet"))
            End If

            EditWithDialog(pivotTable, LoadValues(pivotTable, ExcelProviders.Application), Sub(values) pivotTable.BuildAndSave(values.Options), callback,
                           String.Format(ResourceHelper.GetString("Messages\Refresh", "Refresh_Failed_Detail"), pivotTable.UserDefinedName, pivotTable.Worksheet.Name, pivotTable.DestinationRange.Address(False, False, XlReferenceStyle.xlA1, False, Nothing)))
        End Sub

        ''' <summary>
        ''' Edits the validation list under the active cell (the context menu's Edit).
        ''' </summary>
        Friend Shared Function UpdateValidationList() As String
            Dim activeCell As IRange = ExcelProviders.Application.ActiveCell
            If RangeHelpers.IsValidationList(activeCell) Then
                UpdateValidationList(New NameManager(activeCell).GetDataObject(), Nothing)
            End If
            Return ""
        End Function

        Friend Shared Sub UpdateValidationList(dataObject As DataObject, callback As Action(Of String))
            Dim validation = TryCast(dataObject, DataValidation)
            If validation Is Nothing Then Throw New InsightException(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Edit"))

            EditWithDialog(validation, LoadValues(validation, ExcelProviders.Application), Sub(values) validation.BuildAndSave(values.Options), callback,
                           String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_List"), validation.XDIFObject.DisplayName))
        End Sub

        ''' <summary>
        ''' Rebuilds an object with the given parameter values and options, without asking.
        ''' </summary>
        Friend Shared Sub UpdateObject(dataObject As DataObject, values As ArgumentsDialogValues)
            If dataObject Is Nothing Then Throw New ArgumentNullException(NameOf(dataObject))
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))

            Dim list = TryCast(dataObject, DataListBase)
            Dim table = TryCast(dataObject, DataTable)
            If list IsNot Nothing Then
                list.SetProperties(values)
                list.ExecuteQuery(list.SelectedItems, list.SortItems, list.FilterItems, values.Options)
                list.BuildAndSave(values.Options)
            ElseIf table IsNot Nothing Then
                table.UserValues = values.UserValues
                table.ExecuteQuery()
                BuildTable(table, values.Options)
            Else
                dataObject.UserValues = values.UserValues
                dataObject.ExecuteQuery()
                dataObject.SaveOptionsAndUserValues(dataObject.Worksheet, values.Options)
                dataObject.Build()
                dataObject.SaveDefinition()
            End If
        End Sub

        ''' <summary>
        ''' Edits an object's options (headers, formats, refresh mode, name...) and rebuilds it.
        ''' Returns True when the user cancelled.
        ''' </summary>
        Friend Shared Function UpdateOptions(dataObject As DataObject) As Boolean
            If dataObject Is Nothing Then Throw New InsightException(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Edit"))

            Dim values = LoadValues(dataObject, ExcelProviders.Application)
            Using dialog As New ArgumentsOptionsDialog
                If dialog.Show(values.Options, dataObject.ObjectType) <> DialogResult.OK Then Return True
            End Using

            Using stateManager As New ExcelStateManager
                stateManager.SetToManual()
                Try
                    UpdateObject(dataObject, values)
                Finally
                    stateManager.RestoreFromManual()
                End Try
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Edits the columns, sort order and filters of a list or pivot table in the query editor
        ''' and rebuilds it. Returns True when the user cancelled.
        ''' </summary>
        Friend Shared Function UpdateListColumns(list As DataListBase) As Boolean
            If list Is Nothing Then Throw New InsightException(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Edit"))

            Dim application = ExcelProviders.Application
            Dim values = LoadValues(list, application)
            values.SetQueryItems(list.SelectedItems, list.SortItems, list.FilterItems)

            Using editor As New ArgumentsQueryEditorTreeViewDialog
                editor.Connection = ConnectionManager.GetConnection(list.XDIFObject, application.CreateArgumentCollection(list.UserValues))
                editor.SettingsAndValues = values
                editor.XDIFObject = list.XDIFObject
                editor.ObjectType = list.ObjectType
                If editor.ShowDialogUsingExcelContext() <> DialogResult.OK Then Return True
            End Using

            Using stateManager As New ExcelStateManager
                stateManager.SetToManual()
                Try
                    list.SetProperties(values)
                    list.ExecuteQuery(values.SelectItems, values.SortItems, values.FilterItems, values.Options)
                    list.BuildAndSave(values.Options)
                Finally
                    stateManager.RestoreFromManual()
                End Try
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Resets the list under the active cell to its configured columns, with no filters, and
        ''' rebuilds it.
        ''' </summary>
        Friend Shared Sub ResetObject()
            Try
                Dim list = TryCast(RangeHelpers.GetDataObject(ExcelProviders.Application.ActiveCell), DataListBase)
                If list Is Nothing Then
                    XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Edit"))
                Else
                    list.Reset(ListRefreshFlags.ResetChoosenColumns)
                End If
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            End Try
        End Sub

#End Region

#Region " Validation list values "

        ''' <summary>
        ''' Offers the rows of the validation list under the active cell and writes the row picked
        ''' into the cell's lookup range.
        ''' </summary>
        Friend Shared Function ShowValidationList() As String
            Try
                Dim activeCell As IRange = ExcelProviders.Application.ActiveCell
                If Not RangeHelpers.IsValidationList(activeCell) Then Return ""

                Dim validation = DirectCast(New NameManager(activeCell).GetDataObject(), DataValidation)
                validation.ExecuteQuery(validation.SelectedItems, validation.SortItems, Nothing)
                Dim rows As System.Data.DataTable = validation.GetDataTableToInsert()

                Using picker As New SelectListItem(rows)
                    picker.Text = validation.XDIFObject.DisplayName
                    picker.SelectedValue = Convert.ToString(validation.GetLookupRange(activeCell).Cells(1, -1).Value)
                    If picker.ShowDialogUsingExcelContext() = DialogResult.OK Then
                        Dim picked = rows.Rows.Cast(Of DataRow)().FirstOrDefault(Function(row) String.Equals(Convert.ToString(row(0)), picker.SelectedValue))
                        If picked IsNot Nothing Then validation.SetSelectedValues(picked.ItemArray, activeCell)
                    End If
                End Using
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            End Try
            Return ""
        End Function

#End Region

#Region " Delete, manager "

        ''' <summary>
        ''' Removes the object under the active cell (its cells and its names) once the user agrees.
        ''' The question is owned by the form asking (the object manager), else by no window: a
        ''' window handle that is no form (Excel's) is refused as owner where WinForms has no Win32.
        ''' </summary>
        Friend Shared Sub DeleteActiveObject(Optional owner As IWin32Window = Nothing)
            Dim activeCell As IRange = ExcelProviders.Application.ActiveCell
            Dim dataObject As DataObject = RangeHelpers.GetDataObject(activeCell)
            If dataObject Is Nothing Then
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Remove"))
                Return
            End If

            Dim typeText As String
            Using names As New NameManager(dataObject.UniqueId, ExcelProviders.Application)
                typeText = names.GetObjectTypeString().ToLower()
            End Using
            Dim question = String.Format("Remove the {0} '{1}' from the worksheet?", typeText, dataObject.UserDefinedName)
            If MessageBox.Show(owner, question, AppSettingshelpers.ProductName,
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

            Using dataObject
                dataObject.Delete(dataObject.Worksheet, True)
            End Using
        End Sub

        Friend Shared Sub ShowObjectManager(mode As ObjectManagerMode)
            If ObjectManager.IsShowing Then
                If ObjectManager.Instance.Mode = mode Then
                    ObjectManager.Instance.Activate()
                    Return
                End If
                ObjectManager.Instance.Close()
            End If

            Dim manager = ObjectManager.Instance
            manager.Mode = mode
            manager.ShowUsingExcelContext(ExcelWindow.GetWin32Window())
        End Sub

#End Region

#Region " Migrate "

        ''' <summary>
        ''' Points an object whose source is no longer configured at its upgrade target, keeping its
        ''' place and the values of the parameters both share, and rebuilds it with the target's
        ''' columns.
        ''' </summary>
        Friend Shared Sub MigrateObject(migrator As DataListBase, sourceObjectName As String, target As XDIFObjectBase, returnAction As Action(Of String))
            If migrator Is Nothing Then Throw New ArgumentNullException(NameOf(migrator))
            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))

            Trace.WriteLine(String.Format("Migrating '{0}' from '{1}' to '{2}'.", migrator.UserDefinedName, sourceObjectName, target.Name), "System")
            Dim userValues As New List(Of String)(migrator.UserValues)
            Using names As New NameManager(migrator.UniqueId, ExcelProviders.Application)
                UserValuesManager.FixUserValuesCollection(userValues, target.VisibleParameters, names.GetParameterNames(), 0)
            End Using

            migrator.XDIFObject = target
            migrator.UserValues = userValues
            migrator.Reset(ListRefreshFlags.ResetChoosenColumns)
            migrator.SaveUserValues(migrator.Worksheet)

            returnAction?.Invoke("OK")
        End Sub

        ''' <summary>
        ''' After a failed migration, lets the user correct the parameters of the object that
        ''' failed; a cancel leaves it as it was.
        ''' </summary>
        Friend Shared Sub MigrateObjectOnError(migrator As DataListBase, returnAction As Action(Of String))
            If migrator Is Nothing Then
                returnAction?.Invoke("Cancel")
                Return
            End If

            Dim values As New ArgumentsDialogValues(migrator.ObjectType, migrator.XDIFObject)
            values.UserValues = New List(Of String)(migrator.UserValues)
            EditWithDialog(migrator, values, Sub(v) migrator.BuildAndSave(v.Options), returnAction,
                           String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Error_Inserting_List"), migrator.XDIFObject.DisplayName))
        End Sub

#End Region

#Region " Protected sheets "

        ''' <summary>
        ''' Excel cannot update a pivot table on a protected sheet: names the open sheets where
        ''' that is the case, once, after activation.
        ''' </summary>
        Friend Shared Sub CheckForProtectedSheets()
            Dim sheets As New List(Of String)
            Try
                For Each workbook As IWorkbook In ExcelProviders.Application.Workbooks
                    For Each sheet As IWorksheet In workbook.Worksheets
                        If sheet.ProtectContents Then
                            Dim managers = NameManager.GetNameManagers(sheet)
                            If managers.Any(Function(names) IsPivotType(names.GetObjectType())) Then sheets.Add(workbook.Name & "!" & sheet.Name)
                            For Each names In managers
                                names.Dispose()
                            Next
                        End If
                    Next
                Next
            Catch ex As Exception
                Trace.WriteLine("Unable to check the protected sheets: " & ex.Message, "Error")
            End Try

            If sheets.Count > 0 Then
                XDIFMsgBox.ShowMsg(ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Edit_Pivot_On_Protected_Sheet") &
                                   ControlChars.NewLine & String.Join(ControlChars.NewLine, sheets))
            End If
        End Sub

#End Region

#Region " Helpers "

        ''' <summary>
        ''' The type a list is built as: values down the sheet under a header row, or across it
        ''' beside a header column.
        ''' </summary>
        Private Shared Function GetListBuildType(objectType As XDIFObjectType) As XDIFObjectType
            Select Case objectType
                Case XDIFObjectType.HorizontalList, XDIFObjectType.List, XDIFObjectType.HeaderColumnList
                    Return XDIFObjectType.HeaderColumnList
                Case Else
                    Return XDIFObjectType.HeaderRowList
            End Select
        End Function

        Private Shared Function IsPivotType(objectType As XDIFObjectType) As Boolean
            Return objectType = XDIFObjectType.PivotTable OrElse objectType = XDIFObjectType.FlattenedPivotTable
        End Function

        ''' <summary>
        ''' The parameter values and options an object was saved with.
        ''' </summary>
        Private Shared Function LoadValues(dataObject As DataObject, application As IApplication) As ArgumentsDialogValues
            Dim values As New ArgumentsDialogValues(dataObject.ObjectType, dataObject.XDIFObject)
            Using names As New NameManager(dataObject.UniqueId, application)
                values.LoadFromWorkBook(names)
            End Using
            Return values
        End Function

        ''' <summary>
        ''' Shows the arguments dialog for an object. The dialog runs the query on OK; then the
        ''' object is built here, with Excel held in manual mode. Failures are shown under the
        ''' message given. The callback hears "OK", "Cancel" or "Error".
        ''' </summary>
        Private Shared Sub EditWithDialog(dataObject As DataObject, values As ArgumentsDialogValues, build As Action(Of ArgumentsDialogValues),
                                          callback As Action(Of String), errorMessage As String)
            ArgumentsDialog.Show(dataObject, values,
                Sub(sender As Object, e As Object)
                    Dim result = "Cancel"
                    Try
                        Dim dialog = TryCast(sender, Form)
                        If dialog IsNot Nothing AndAlso dialog.DialogResult = DialogResult.OK Then
                            Using stateManager As New ExcelStateManager
                                stateManager.SetToManual()
                                Try
                                    build(values)
                                Finally
                                    stateManager.RestoreFromManual()
                                End Try
                            End Using
                            result = "OK"
                        End If
                    Catch ex As Exception
                        result = "Error"
                        XDIFMsgBox.ShowEx(New InsightException(errorMessage, ex))
                    Finally
                        callback?.Invoke(result)
                    End Try
                End Sub)
        End Sub

        ''' <summary>
        ''' Writes a table whose query has run, with the options chosen, and saves its settings.
        ''' </summary>
        Private Shared Sub BuildTable(table As DataTable, options As ArgumentsDialogOptions)
            Dim isNew = table.IsNew
            table.InsertColumnHeaders = options.ShowColumnHeaders
            table.AutoFormat = options.AutoFormat
            If isNew Then table.ValidateDestination(True)

            table.Build()
            table.SaveOptionsAndUserValues(table.Worksheet, options)
            table.SaveDefinition()
            table.SaveUserDefinedName(options.UserDefinedName)
            table.SaveColumnHashCode(table.GetColumnHashCode())
            If isNew AndAlso options.ApplyDefaultTableStyle Then table.ApplyStyle()
        End Sub

#End Region

    End Class

End Namespace
