' Collects a value for each visible parameter of a configured data object, then runs that object's
' query into the workbook. The shared Show method checks its arguments, sizes the user-values list
' to the visible parameters and opens the form over the Excel window. On Load, GenerateUI builds
' one table row per parameter, and filter items can add more rows through AddOrRemoveFilterParams.
' Typed text, the lookup picker, the range picker and Excel selection changes all write into
' SettingsAndValues.UserValues by row index, so that list must stay aligned with
' VisibleParameters. OK validates and closes the form; FormClosing then starts the query on a
' background task and calls the caller's callback, or reopens the dialog after a failure.
Imports ActiveQueryBuilder.Core
Imports ExcelDna.Integration
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Class ArgumentsDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Name prefix of each generated value text box. The row index is appended as two digits, so
    ''' row 3 is "valueTextbox03". The other controls in that row are found by swapping this prefix
    ''' for their own.
    ''' </summary>
    Private Const ValueTextBoxPrefix As String = "valueTextbox"

    ''' <summary>
    ''' Holds the XDIFMsgBox.ShowOnThread value found on Load, so the Disposed handler can put it
    ''' back.
    ''' </summary>
    Private _prevXDIFMsgBoxThread As Thread

    ''' <summary>
    ''' Each new instance joins the shared list read by Showing; the Disposed handler takes it out
    ''' again.
    ''' </summary>
    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _instances.Add(Me)

    End Sub

    ''' <summary>
    ''' True while any registered dialog is visible. A constructed but hidden or not yet shown
    ''' dialog does not count.
    ''' </summary>
    Friend Shared ReadOnly Property Showing As Boolean
        Get
            For Each d In _instances
                If d.Visible Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Shared by all instances: holds every constructed dialog until it is disposed.
    ''' </summary>
    Private Shared ReadOnly _instances As New System.Collections.Generic.List(Of ArgumentsDialog)

    Private _loaded As Boolean = False
    Private _settingsAndValues As ArgumentsDialogValues
    ''' <summary>
    ''' Row index of the value box that last got focus. Lookup, range selection and Excel selection
    ''' changes act on this row. It starts at 0, so before any box is entered they act on the first
    ''' row.
    ''' </summary>
    Private _focusedIndex As Integer = 0
    ''' <summary>
    ''' Captured only from the first SettingsAndValues assigned. GetSelectItems reads it to decide
    ''' whether to load column aliases from the destination range.
    ''' </summary>
    Private _wasShowingColumnHeaders As Boolean
    Private _uniqueId As String
    Private _calculationWorksheet As IWorksheet
    Private _XDIFObject As XDIFObjectBase
    Private _XDIFObjectType As XDIFObjectType
    Private _InsightStudioMode As Boolean = False
    Private _AditionalObjectMode As Boolean = False
    Private _visibleParams As ParameterCollection

    ''' <summary>
    ''' Checks the arguments, refuses to open while a data-engine cancellation is in progress, and
    ''' prepares the user values before showing the form. For an existing object, the workbook names
    ''' repair the user-values list; for a new one, the list is resized and blanks get defaults.
    ''' afterClosed is not called here; FormClosing calls it or queues it later.
    ''' </summary>
    Public Shared Sub Show(dataObject As DataObject, settingsAndValues As ArgumentsDialogValues, afterClosed As Action(Of Object, Object))

        If dataObject Is Nothing Then Throw New ArgumentNullException(NameOf(dataObject))
        If dataObject.XDIFObject Is Nothing Then Throw New ArgumentException("dataObject has no XDIFObject.", NameOf(dataObject))
        If settingsAndValues Is Nothing Then Throw New ArgumentException("No default user values provided.", NameOf(settingsAndValues))
        If afterClosed Is Nothing Then Throw New ArgumentNullException(NameOf(afterClosed))

        ' Throws instead of opening a dialog whose query would be cancelled straight away; the
        ' message comes from the localized string table.
        If DataEngine.IsCancellationRequested Then
            Throw New OperationCanceledException(GetString("Messages\Refresh", "Cancellation_In_Progress"))
        End If

        ' Stays Nothing for a new object; the isNew property later tests this same value through
        ' _uniqueId.
        Dim uniqueId As String = Nothing
        If Not dataObject.IsNew Then
            uniqueId = dataObject.UniqueId
        End If

        Dim dialog As New ArgumentsDialog
        dialog.XDIFObject = dataObject.XDIFObject
        dialog.XDIFObjectType = dataObject.ObjectType
        dialog.InsightStudioMode = False
        dialog.AditionalObjectMode = False
        dialog.AfterClosedAction = afterClosed

        ' Ensures a list exists, so the fix-up and resize calls below always receive a collection.
        If settingsAndValues.UserValues Is Nothing Then
            settingsAndValues.UserValues = New List(Of String)
        End If

        ' Nothing when the caller passed no filter items. For an existing object the count is then
        ' taken from the saved names instead.
        Dim filterItemsCount As Integer? = settingsAndValues.FilterItems?.Count

        If Not dataObject.IsNew Then

            Using names As New NameManager(uniqueId, ExcelProviders.Application)

                If filterItemsCount Is Nothing Then
                    ' Filter items become extra parameter rows after the visible ones, so their
                    ' count is part of the size the user-values list must reach.
                    filterItemsCount = names.GetFilterItemAliases.Count
                End If

                'Fix  missing parameter in the user values collection.
                UserValuesManager.FixUserValuesCollection(settingsAndValues.UserValues, dialog.VisibleParameters, names.GetParameterNames(), filterItemsCount.Value)

            End Using

        Else
            'Fix the size of userValues collection for new objects.
            If filterItemsCount IsNot Nothing Then
                ' Sizes the list for the visible parameters plus the filter rows; with no filter
                ' items the extra count is 0 (next branch).
                UserValuesManager.ResizeUserValuesCollection(settingsAndValues.UserValues, dialog.VisibleParameters, filterItemsCount.Value)
            Else
                UserValuesManager.ResizeUserValuesCollection(settingsAndValues.UserValues, dialog.VisibleParameters, 0)
            End If
            ' A new object's boxes start at the parameters' default values.
            For i = 0 To dialog.VisibleParameters.Count - 1
                ' Only entries that are Nothing or empty take the default; values the caller
                ' supplied are kept. The loop indexes up to VisibleParameters.Count - 1, so it
                ' relies on the resize above.
                If String.IsNullOrEmpty(settingsAndValues.UserValues(i)) Then settingsAndValues.UserValues(i) = dialog.VisibleParameters(i).DefaultValue
            Next
        End If

        ' The setter records the column-header option and whether query items were supplied. It
        ' must run before the form loads, because GenerateUI and SetSelectSortFilterItems read
        ' that state.
        dialog.SettingsAndValues = settingsAndValues
        ' Assigning the object directly means the DataObject getter never has to look it up again
        ' by unique id.
        dialog.DataObject = dataObject
        dialog._uniqueId = uniqueId
        ' The form stays reachable through _instances until it is disposed, so the local reference
        ' can be dropped.
        dialog.ShowUsingExcelContext(ExcelWindow.GetWin32Window)
        dialog = Nothing

    End Sub

    Friend Property XDIFObject() As XDIFObjectBase
        Get
            Return _XDIFObject
        End Get
        Set(value As XDIFObjectBase)
            _XDIFObject = value
        End Set
    End Property

    ''' <summary>
    ''' An id that is Nothing, empty or only whitespace marks the object as new.
    ''' </summary>
    Private ReadOnly Property isNew As Boolean
        Get
            Return String.IsNullOrWhiteSpace(_uniqueId)
        End Get
    End Property

    Friend Property XDIFObjectType() As XDIFObjectType
        Get
            Return _XDIFObjectType
        End Get
        Set(value As XDIFObjectType)
            _XDIFObjectType = value
        End Set
    End Property

    ''' <summary>
    ''' When nothing has been assigned, the getter creates and caches default values built from the
    ''' current object type and object.
    ''' </summary>
    Friend Property SettingsAndValues() As ArgumentsDialogValues
        Get
            If _settingsAndValues Is Nothing Then
                _settingsAndValues = New ArgumentsDialogValues(XDIFObjectType, XDIFObject)
            End If
            Return _settingsAndValues
        End Get
        Set(value As ArgumentsDialogValues)

            If _settingsAndValues Is Nothing Then
                ' Only the first assignment captures ShowColumnHeaders; later assignments leave
                ' _wasShowingColumnHeaders as it was.
                _wasShowingColumnHeaders = value.Options.ShowColumnHeaders
            End If

            If _queryItemsLoaded = False Then
                ' Once any select, sort or filter collection arrives, SetSelectSortFilterItems
                ' stops reloading items. This class only ever sets the flag to True.
                If value.SelectItems IsNot Nothing OrElse value.SortItems IsNot Nothing OrElse value.FilterItems IsNot Nothing Then
                    _queryItemsLoaded = True
                End If
            End If

            _settingsAndValues = value

        End Set
    End Property

    Private Property InsightStudioMode As Boolean
        Get
            Return _InsightStudioMode
        End Get
        Set(value As Boolean)
            _InsightStudioMode = value
        End Set
    End Property

    Private Property AditionalObjectMode As Boolean
        Get
            Return _AditionalObjectMode
        End Get
        Set(value As Boolean)
            _AditionalObjectMode = value
        End Set
    End Property

    ''' <summary>
    ''' Computed once and cached. AddOrRemoveFilterParams later replaces the cache with a list that
    ''' also holds filter parameters. With no XDIFObject, an empty collection is returned and
    ''' nothing is cached.
    ''' </summary>
    Private ReadOnly Property VisibleParameters As ParameterCollection
        Get
            If _visibleParams Is Nothing Then
                If XDIFObject Is Nothing Then
                    Return New ParameterCollection
                Else
                    _visibleParams = New ParameterCollection(XDIFObject, XDIFObject.Parameters.Where(Function(item) item.IsVisible).Select(Function(item) item))
                End If
            End If

            Return _visibleParams

        End Get
    End Property

#Region " History Variabels "

    ''' <summary>
    ''' Handed to the query editor dialog each time it opens, so settings kept there for other lists
    ''' stay with this dialog between openings.
    ''' </summary>
    Friend Property AdditionalListSettings As New Dictionary(Of Configuration.List, ArgumentsDialogValues)

#End Region

#Region " DataObject related Members "

    Private _dataObject As DataObject

    Private Property DataObject As DataObject
        Get
            ' Existing objects are loaded lazily by unique id and type. For a new object the
            ' getter returns only what Show assigned.
            If _dataObject Is Nothing AndAlso Not isNew Then
                _dataObject = DataObjectFactory.GetDataObject(_uniqueId, XDIFObjectType, ExcelProviders.Application)
            End If
            Return _dataObject
        End Get
        Set(value As DataObject)
            _dataObject = value
        End Set
    End Property

    Private ReadOnly Property DestinationSheetName As String
        Get
            ' Returns Nothing when there is no data object, destination range or worksheet.
            ' Callers compare this name with a range's sheet to decide whether an address needs a
            ' sheet prefix.
            If DataObject Is Nothing OrElse DataObject.DestinationRange Is Nothing OrElse DataObject.DestinationRange.Worksheet Is Nothing Then Return Nothing
            Return DataObject.DestinationRange.Worksheet.Name
        End Get
    End Property

    ''' <summary>
    ''' Set when OK closes the form. Continuations added in FormClosing report its fault or complete
    ''' the close.
    ''' </summary>
    Friend Property QueryTask As Task

    Private Property AfterClosedAction As Action(Of Object, Object)

    ''' <summary>
    ''' Converts between box text and the stored user-value form (FormatForInput, FormatForSave,
    ''' FormulaConverter), using the active sheet and the array column separator.
    ''' </summary>
    Private ReadOnly Property ExcelUserValueConverter As Configuration.ExcelUserValueConverter = New Configuration.ExcelUserValueConverter(ExcelProviders.Application.ActiveSheet, InsightStudioMode, ApplicationInformation.ArrayColumnSeparator, DataObject.ForceShowNames)

#End Region

#Region " Base Functionality "

    ''' <summary>
    ''' Leaves the shared list and restores the message-box thread saved on Load. It also unhooks
    ''' the Excel selection handler, so selection changes no longer reach this form.
    ''' </summary>
    Private Sub ArgumentsInputDialog_Disposed(sender As System.Object, e As System.EventArgs) Handles Me.Disposed
        _instances.Remove(Me)
        XDIFMsgBox.ShowOnThread = _prevXDIFMsgBoxThread

        RemoveHandler ExcelProviders.Application.SheetSelectionChange, AddressOf Excel_SheetSelectionChange
    End Sub

    Private Sub ArgumentsDialog_FormClosing(sender As Object, e As FormClosingEventArgs) _
        Handles Me.FormClosing

        ' Because events set on controls that are created at runtime are not guaranteed to be disposed,
        ' we need to make sure they are properly disposed.
        For Each ctrl As Control In TableLayoutPanel1.Controls
            If TypeOf (ctrl) Is TextBox Then
                If ctrl.Name.StartsWith(ValueTextBoxPrefix, StringComparison.Ordinal) Then
                    RemoveHandler ctrl.Enter, AddressOf ValueTextBox_Enter
                    RemoveHandler ctrl.Leave, AddressOf ValueTextBox_Leave
                    RemoveHandler ctrl.TextChanged, AddressOf ValueTextBox_TextChanged
                End If
            End If
        Next

        ' Gives focus back to Excel before any query starts or callback runs.
        ExcelWindow.FocusExcel()

        If Me.DialogResult = DialogResult.OK Then
            ' Lists receive the whole SettingsAndValues, options included, through SetProperties;
            ' other data objects receive only the user values.
            Dim dataList As DataListBase = TryCast(DataObject, DataListBase)
            If dataList Is Nothing Then
                DataObject.UserValues = SettingsAndValues.UserValues
                QueryTask = Task.Run(
                    Sub()
                        DataObject.ExecuteQuery(SettingsAndValues.SelectItems, SettingsAndValues.SortItems, SettingsAndValues.FilterItems)
                    End Sub)
            Else
                dataList.SetProperties(SettingsAndValues)
                QueryTask = Task.Run(
                    Sub()
                        dataList.ExecuteQuery(SettingsAndValues.SelectItems, SettingsAndValues.SortItems, SettingsAndValues.FilterItems, SettingsAndValues.Options)
                    End Sub)
            End If
            ' On a fault, the first inner exception is taken. Unless it is an
            ' OperationCanceledException, the error is shown and the dialog reopens with the same
            ' data object, values and callback, so the user can correct the input. The callback
            ' itself is not invoked on this path.
            QueryTask.ContinueWith(
                Sub(t As Task)
                    Dim theException = t.Exception.Flatten().InnerException
                    ' QueueAsMacro runs the work on Excel's main thread once Excel can accept
                    ' macro calls, rather than on the task's pool thread.
                    ExcelAsyncUtil.QueueAsMacro(
                        Sub()
                            If Not TypeOf theException Is OperationCanceledException Then
                                XDIFMsgBox.ShowEx(theException)
                                ArgumentsDialog.Show(DataObject, SettingsAndValues, AfterClosedAction)
                            End If
                        End Sub
                    )
                End Sub,
                Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted)

            ' Only a successful query leads to the callback, again through Excel's macro queue.
            ' After a cancellation fault, neither a message nor the callback follows.
            QueryTask.ContinueWith(
                Sub()
                    ExcelAsyncUtil.QueueAsMacro(Sub() InvokeAfterClosedAction())
                End Sub,
                Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion)
        Else
            ' Cancel or any other close: the callback runs at once on the UI thread.
            InvokeAfterClosedAction()
        End If

    End Sub

    ''' <summary>
    ''' Exceptions thrown by the caller's callback are shown in a message box instead of escaping
    ''' into form event handling.
    ''' </summary>
    Private Sub InvokeAfterClosedAction()
        Try
            AfterClosedAction.Invoke(Me, EventArgs.Empty)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Private Sub ArgumentsInputDialog_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        ' While the form is open, XDIFMsgBox shows its messages on this UI thread; Disposed
        ' restores the earlier thread.
        _prevXDIFMsgBoxThread = XDIFMsgBox.ShowOnThread
        XDIFMsgBox.ShowOnThread = Thread.CurrentThread

        If InsightStudioMode = False Then
            ' Records the current selection, so Excel_SheetSelectionChange can ignore other
            ' workbooks and unchanged addresses.
            _currentSelection = TryCast(ExcelProviders.Application.Selection, IRange)
        End If

        ' Starts one third of the way into the Excel window; CenterToParent below moves it again
        ' once the rows exist.
        Me.Left = ExcelWindow.Left + CInt(ExcelWindow.Width / 3)
        Me.Top = ExcelWindow.Top + CInt(ExcelWindow.Height / 3)

        ' The designer caption is used as a format string, with {0} replaced by the object's type
        ' description.
        Me.Text = String.Format(Me.Text, XDIFObject.GetTypeDescription)

        ' Rows must exist before filter parameters are merged, because AddOrRemoveFilterParams
        ' rebuilds the UI only when the parameter list changes.
        GenerateUI()

        ' Arguments, and objects whose connection cannot be resolved, get no filter parameter
        ' rows.
        If XDIFObjectType <> Configuration.XDIFObjectType.Argument Then
            If getConnection() IsNot Nothing Then
                Dim filterItems As FilterItemCollection = SettingsAndValues.FilterItems

                ' Filter items passed to Show take priority. Otherwise they are read from the
                ' saved names, which gives an empty collection for a new object.
                If filterItems Is Nothing Then
                    filterItems = GetFilterItems()
                End If

                ' With no filters, SettingsAndValues.FilterItems keeps whatever was passed in,
                ' possibly Nothing, and the rows stay as generated.
                If filterItems.Count > 0 Then
                    SettingsAndValues.FilterItems = filterItems
                    AddOrRemoveFilterParams(filterItems)
                End If

            End If
        End If

        CenterToParent()

        Using g As Graphics = CreateGraphics()
            ' Picks the lookup icon for the vertical DPI. A DPI between the listed steps, such as
            ' 168, matches no case and keeps the designer image.
            Select Case g.DpiY
                Case Is <= 96
                    LookupButton.Image = My.Resources.lookup_96
                Case 120
                    LookupButton.Image = My.Resources.lookup_120
                Case 144
                    LookupButton.Image = My.Resources.lookup_144
                Case Is >= 192
                    LookupButton.Image = My.Resources.lookup_192
            End Select
        End Using

        ' Subscribed only after the rows exist. _loaded = True then lets TextChanged handlers act,
        ' so text set during GenerateUI does not trigger connection checks.
        AddHandler ExcelProviders.Application.SheetSelectionChange, AddressOf Excel_SheetSelectionChange
        _loaded = True

    End Sub

    Private Function CreateLocalArrayString(enumerable As IEnumerable) As String

        ' Wraps the joined items in braces; the doubled braces in the format string are literal
        ' braces around {0}. Null items are written as "Nothing", using the local array column
        ' separator.
        Return String.Format("{{{0}}}", enumerable.ToCSVString(True, Int32.MaxValue, ApplicationInformation.ArrayColumnSeparatorLocal, "Nothing", Nothing))
    End Function

    Private Sub LookupButtonClick(sender As System.Object, e As System.EventArgs) Handles LookupButton.Click

        ' Saves the focused box first, so the copy below holds its latest text. The copy then has
        ' that row's value replaced by "=", while SettingsAndValues keeps the real one.
        Dim param As Parameter = VisibleParameters(_focusedIndex)

        SetUserValue(_focusedIndex)
        Dim currentParams As List(Of String) = New List(Of String)(SettingsAndValues.UserValues)
        currentParams(_focusedIndex) = "="

        Dim runTimeParams = XDIFObject.GetRuntimeParameterCollection(ExcelProviders.Application, currentParams)

        ' No runtime parameters means the object's parameters could not be resolved. Only a
        ' connection parameter may continue, since its picker lists configured connections instead
        ' of running a query.
        If runTimeParams Is Nothing Then
            If Not param.IsConnectionParam Then
                XDIFMsgBox.ShowMsg(ConnectionManager.InvalidErrorMessage)
                Return
            End If

        Else
            ' Applies default user values and the configured substitutions before a stored value
            ' is read below.
            runTimeParams.DefaultUserValues(False, True)
            runTimeParams.SetQueryValues(ConfigurationManager.Instance.SubstitutionInfos)
        End If

        ' Value boxes are looked up by name, e.g. focused index 7 gives "valueTextbox07".
        Dim textBoxText As String = TableLayoutPanel1.Controls(ValueTextBoxPrefix + _focusedIndex.ToString("00")).Text
        Dim valueBox As TextBox = DirectCast(TableLayoutPanel1.Controls(ValueTextBoxPrefix + _focusedIndex.ToString("00")), TextBox)

        Try

            ' An empty box falls back to the runtime parameter's current value. Non-empty text is
            ' resolved against the parameter's type, and a collection becomes a local array
            ' literal, so the picker starts on the matching entry.
            If String.IsNullOrWhiteSpace(textBoxText) Then
                'The expression is not shown in the textbox 
                'So find out if there is a value saved for this expression 
                'Pick the first one.
                If runTimeParams IsNot Nothing Then
                    Dim currentParam As Parameter = runTimeParams(param.Name)
                    If currentParam IsNot Nothing Then
                        If currentParam.UserValue.Value IsNot Nothing Then
                            textBoxText = currentParam.UserValue.Value.ToString
                        End If
                    End If
                End If
            Else
                Dim value As Object = UserValuesManager.ResolveValue(textBoxText, param.DataType, False)
                If value IsNot Nothing Then
                    If TypeOf value Is ICollection Then
                        textBoxText = CreateLocalArrayString(DirectCast(value, ICollection))
                    Else
                        textBoxText = value.ToString
                    End If
                End If
            End If

            ' A connection parameter picks from the configured connections as a table. A Cancel
            ' result still goes through SetSelectedValue, which then only refocuses the box.
            If param.IsConnectionParam Then
                Using picker As SelectListItem = New SelectListItem(ConfigurationManager.Instance.ConnectionInfos.ToDataTable())
                    picker.InsightStudioMode = InsightStudioMode
                    picker.Left = Me.Left
                    picker.Top = Me.Top
                    picker.SelectedValue = textBoxText
                    If picker.ShowDialogUsingExcelContext() = DialogResult.OK Then
                        SetSelectedValue(DialogResult.OK, valueBox, param, picker.SelectedValue)
                    Else
                        SetSelectedValue(DialogResult.Cancel, valueBox, param, picker.SelectedValue)
                    End If
                End Using
            Else
                If param.Lookup Is Nothing Then
                    ' Without a lookup definition, the button only validates the current values.
                    ' Any InsightException is shown by the catch below, with this parameter's
                    ' display name in the message prefix.
                    ValidateParameters(param)
                Else
                    ' The lookup runs against the connection resolved from all current user
                    ' values. The model is fetched under a lock on that connection, the same lock
                    ' PreLoadModel and the item loaders take, so model loading on one connection
                    ' is serialized.
                    Dim args = ExcelProviders.Application.CreateArgumentCollection(SettingsAndValues.UserValues)
                    Dim currentConnection = ConnectionManager.GetConnection(XDIFObject, args)

                    Using picker As SelectListItem = New SelectListItem(New ExecuteLookupRequest(param.Lookup, args, currentConnection))

                        SyncLock currentConnection
                            picker.Model = currentConnection.GetDBModel()
                        End SyncLock

                        picker.InsightStudioMode = InsightStudioMode
                        picker.Left = Me.Left
                        picker.Top = Me.Top
                        picker.SelectedValue = textBoxText

                        ' OK and Cancel both go through SetSelectedValue, which decides whether to
                        ' write the value.
                        Dim dr As DialogResult = picker.ShowDialogUsingExcelContext()
                        SetSelectedValue(dr, valueBox, param, picker.SelectedValue)

                    End Using
                End If
            End If
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the selt value.
    ''' </summary>
    ''' <param name="result"></param>
    ''' <param name="valueBox"></param>
    ''' <param name="param"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Private Sub SetSelectedValue(result As DialogResult, valueBox As TextBox, param As Parameter, value As String)

        ' Only OK changes the box; any other result just returns focus to it.
        If result = DialogResult.OK Then

            ' Quotes the picked value as a text literal when the parameter is a string or the
            ' value is not numeric. Blank values, brace-wrapped arrays and CONCATENATE( formulas
            ' are left as they are. For example, picking North gives "North" in quotes, while 42
            ' for a numeric parameter stays 42.
            If ((param.DataType = Interfaces.Excel.DataType.String Or Not IsNumeric(value)) AndAlso Not String.IsNullOrWhiteSpace(value) AndAlso Not (value.StartsWith("{") And value.EndsWith("}")) AndAlso Not (value.StartsWith("CONCATENATE("))) Then value = """" & value & """"
            valueBox.Text = value
            valueBox.Focus()
            ' The box gets focus before saving, then the stored value and the resolved-value label
            ' are both refreshed from the new text.
            SetUserValueAndDisplayResolved(valueBox)

        Else
            valueBox.Focus()
        End If

    End Sub

    ''' <summary>
    ''' The button's Tag holds its row index. The form is hidden and screen updating is forced on
    ''' while Excel's InputBox collects a range or a number. Both are restored afterwards.
    ''' </summary>
    Private Sub RefeditButtonClick(sender As Object, e As EventArgs)
        ExcelWindow.FocusExcel()

        Dim excel As IApplication = ExcelProviders.Application
        Dim ScreenUpdating As Boolean = excel.ScreenUpdating

        If ScreenUpdating = False Then
            excel.ScreenUpdating = True
        End If

        Me.Opacity = 0

        Dim id As Integer = CInt(DirectCast(sender, Button).Tag)
        Dim valueBox As TextBox = DirectCast(TableLayoutPanel1.Controls(ValueTextBoxPrefix & id.ToString("00")), TextBox)

        Dim retVal = excel.InputBox(
            GetString("InsightStrings", "Select_A_Range"),
            valueBox.Text)

        valueBox.Focus()

        ' InputBox returns a Boolean (False) when the user cancels; the box is then left
        ' unchanged.
        If Not TypeOf retVal Is Boolean Then
            Dim resultText As String

            If TypeOf retVal Is IRange Then
                Dim r = DirectCast(retVal, IRange)

                ' A range in another workbook becomes an external absolute reference. In this
                ' workbook, a sheet other than the destination gets a sheet-qualified address from
                ' RangeHelpers. On the destination sheet it is a plain absolute address such as
                ' $B$2.
                If r.Worksheet.Parent.Name <> excel.ActiveWorkbook.Name Then
                    resultText = r.Address(True, True, XlReferenceStyle.xlA1, True, Nothing)
                Else
                    If r.Worksheet.Name <> DestinationSheetName Then
                        resultText = RangeHelpers.GetWorksheetRangeAddress(r)
                    Else
                        resultText = r.Address(True, True, XlReferenceStyle.xlA1, False, Nothing)
                    End If
                End If
            Else
                'it's a number
                resultText = retVal.ToString
            End If

            valueBox.Text = resultText
            SetUserValueAndDisplayResolved(valueBox)
        End If

        Me.Opacity = 100
        ' Puts back the user's setting, which was switched on only for the picking.
        excel.ScreenUpdating = ScreenUpdating
        valueBox.SelectionStart = valueBox.Text.Length
    End Sub

    Private Function GetSQLQuery() As SQLQuery
        Dim userInputWhere As String = Nothing
        Return XDIFObject.GetSQLQuery(getConnection(), userInputWhere, False)
    End Function

    ''' <summary>
    ''' Set once select, sort and filter items are in SettingsAndValues. It stops
    ''' SetSelectSortFilterItems from overwriting choices made in the query editor.
    ''' </summary>
    Private _queryItemsLoaded As Boolean

    ''' <summary>
    ''' Loads query items at most once per dialog. An existing list's saved items come first;
    ''' otherwise names or object defaults are used. Runs before the query editor opens and, for
    ''' editable lists, on OK.
    ''' </summary>
    Private Sub SetSelectSortFilterItems()
        If _queryItemsLoaded = False Then
            If isNew = False AndAlso TypeOf DataObject Is DataListBase Then
                'Initial select & sort items from data list.
                Dim dataList As DataListBase = DirectCast(DataObject, DataListBase)
                If dataList.SelectedItems IsNot Nothing OrElse dataList.SortItems IsNot Nothing OrElse dataList.FilterItems IsNot Nothing Then
                    SettingsAndValues.SetQueryItems(dataList.SelectedItems, dataList.SortItems, dataList.FilterItems)
                    _queryItemsLoaded = True
                End If
            End If
        End If

        If _queryItemsLoaded = False Then
            ' Fallback for new objects, non-list objects and lists with no saved items; after it
            ' the flag is always set.
            SettingsAndValues.SetQueryItems(New SelectItemCollection(GetSelectItems()), New SortItemCollection(GetSortItems()), GetFilterItems())
            _queryItemsLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Passes without any column check for column, block and argument objects, when no query can be
    ''' built, when its SQL is empty or a user WHERE exists, or when columns are selected. Otherwise
    ''' it shows the no-columns message and fails. A new object with grouped select items also fails
    ''' on a sheet whose contents are protected.
    ''' </summary>
    Private Function ValidateSelectItems() As Boolean
        Dim userinputWhere As String = Nothing
        Dim query As SQLQuery = Nothing
        Dim conn As Connection = getConnection()
        If conn IsNot Nothing Then
            If XDIFObject.IsQueryEditPossible Then
                query = XDIFObject.GetSQLQuery(conn, userinputWhere, False)
            End If
        End If

        ' OrElse short-circuits, so AreColumnsSelected, which may build the SQL again, runs only
        ' when the earlier checks fail.
        If (XDIFObjectType = Configuration.XDIFObjectType.Column Or XDIFObjectType = Configuration.XDIFObjectType.Block Or XDIFObjectType = Configuration.XDIFObjectType.Argument) OrElse query Is Nothing OrElse AreColumnsSelected() OrElse String.IsNullOrWhiteSpace(query.SQL) OrElse Not String.IsNullOrWhiteSpace(userinputWhere) Then

            If isNew Then
                If SettingsAndValues.SelectItems IsNot Nothing Then
                    If SettingsAndValues.SelectItems.GetGroupedItems.Count > 0 Then

                        ' It doesn't seem necessary to do this check for new list.  All protected sheets do not have the ProtectData property (which seems to have been added after Excel 2007), so
                        ' it will result in an exception when the list is being inserted on a protected sheet.  Ideally, we should not check anything for new List as it seems to cause
                        ' more confusion than help save user's time. 
                        If ExcelProviders.Application.ActiveSheet.ProtectContents Then
                            XDIFMsgBox.ShowMsg(
                                "You cannot insert a list with grouping into a protected sheet. Either remove the grouping or the protection.")
                            Return False
                        End If
                    End If
                End If
            End If

            Return True
        Else
            XDIFMsgBox.ShowMsg(
                String.Format(GetString("Messages\ListsAndTables", "Cannot_Insert_No_Columns_Selected"),
                              XDIFObject.GetTypeDescription().ToLower()))
        End If
        Return False
    End Function

    Private Sub ButtonOK_Click(sender As System.Object, e As System.EventArgs) Handles ButtonOK.Click
        ' Focusing the button first makes the focused value box raise Leave, which saves its text
        ' into UserValues before anything is validated.
        DirectCast(sender, Control).Focus()
        Try
            Cursor = Cursors.WaitCursor

            ' Connection is required to construct SQL Query.
            Select Case XDIFObjectType
                ' These types can be inserted only when they have result query text or query data.
                Case XDIFObjectType.StoredProcedure, XDIFObjectType.TableValuedFunction, XDIFObjectType.DirectList
                    If XDIFObject.ResultQuery Is Nothing OrElse (String.IsNullOrWhiteSpace(XDIFObject.ResultQueryText) AndAlso XDIFObject.ResultQuery.QueryData Is Nothing) Then
                        Throw New InsightException(String.Format(GetString("Messages\ListsAndTables", "Cannot_Insert_No_Query_Text"), XDIFObject.GetTypeDescription().ToLower()))
                    End If
            End Select

            ValidateParameters()

            ' With throwExceptions True, a failed connection lookup surfaces here as a message
            ' instead of yielding Nothing.
            Dim conn As Connection = getConnection(True)
            If conn IsNot Nothing AndAlso Not XDIFObject.SupportsConnection(conn) Then
                Throw New InsightException(String.Format(GetString("Messages\ListsAndTables", "Cannot_Insert_Data_Provider_Not_Supported"), XDIFObject.GetTypeDescription().ToLower(), XDIFObject.Description, getConnectionNo(), conn.DataProvider))

            End If

            If TypeOf XDIFObject Is Configuration.List Then
                If XDIFObject.IsQueryEditPossible Then
                    SetSelectSortFilterItems()
                End If
            End If

            ' Close raises FormClosing, which starts the query for an OK result; Dispose then
            ' removes this instance from _instances.
            If ValidateSelectItems() Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
                Me.Dispose()
            End If

        Catch ex As Exception
            Cursor = Cursors.Default
            XDIFMsgBox.ShowEx(ex)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The background task that re-enables the query editor button; EnableQueryEditorButton starts
    ''' a new one only when none is running.
    ''' </summary>
    Private queryEditorTask As Task
    Private factory As New TaskFactory

    Private Sub ValidateParameters()
        ValidateParameters(XDIFObject)
    End Sub

    ''' <summary>
    ''' Walks the visible parameters in order and stops at the first problem: a required value
    ''' stored as exactly "=", or a value that resolves to an error. The collection's own Validate
    ''' runs only after that. The message prefix uses forObject's type and name, or "Parameter
    ''' Lookup" and the display name for a parameter.
    ''' </summary>
    Private Sub ValidateParameters(forObject As INamedConfigurationNode)

        Dim ErrorString As String = ""

        For Each param As Parameter In VisibleParameters
            ' The position in VisibleParameters is also the index into UserValues, so the two
            ' lists must stay aligned.
            Dim index As Integer = VisibleParameters.IndexOf(param)
            'This child parameter can be passed to the parent to be used behind the scene inside a SP/TVF. 
            If param.IsRequired AndAlso SettingsAndValues.UserValues(index).Equals("=") Then
                ErrorString = GetString("Messages\ListsAndTables", "Parameter_Error_Required_Missing")
                Exit For
            Else
                Dim userValue = SettingsAndValues.UserValues(index)
                Dim o As Object = UserValuesManager.ResolveValue(userValue, DataType.Any, False)

                If UserValuesManager.IsError(o, False) Then
                    ErrorString = String.Format("Value of parameter {0} is ", param.DisplayName)

                    ' Values of 255 characters or more, and array formulas written as ={...}, are
                    ' reported as invalid. Any other error value names its error type.
                    If Not (userValue.ToString.Length < 255) OrElse (userValue.StartsWith("={") AndAlso userValue.EndsWith("}")) Then
                        ErrorString += "invalid"
                    Else
                        ErrorString +=
                            String.Format("an error of type {0}", UserValuesManager.ResolveError(o))
                    End If
                    Exit For
                End If
            End If
        Next

        Dim typeName As String = forObject.GetType.Name
        Dim nodeName As String = forObject.Name

        If TypeOf forObject Is IXDIFObjectBase Then
            typeName = DirectCast(forObject, IXDIFObjectBase).GetTypeDescription()
            nodeName = DirectCast(forObject, IXDIFObjectBase).GetShortDescription()
        Else
            If TypeOf forObject Is IParameter Then
                typeName = "Parameter Lookup"
                nodeName = DirectCast(forObject, IParameter).DisplayName
            End If

        End If
        Dim errorPrefix As String = String.Format(GetString("Messages\ListsAndTables", "Parameter_Error_Prefix"), typeName, nodeName)

        ' Parameter requirement check has the highest priority.
        If String.IsNullOrEmpty(ErrorString) = False Then
            Throw New InsightException(errorPrefix & Environment.NewLine & Environment.NewLine & ErrorString)
        End If

        Try
            ' Only InsightException is rewrapped with the same prefix; other exceptions propagate
            ' unchanged to the caller.
            VisibleParameters.Validate(SettingsAndValues.UserValues)
        Catch ex As Fenmetia.Insight.Configuration.InsightException
            Throw New InsightException(errorPrefix & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

    End Sub

    Private Function AreColumnsSelected() As Boolean
        ' Select items already in SettingsAndValues count first; otherwise the object's SQL is
        ' built and checked for a select part.
        If SettingsAndValues.SelectItems IsNot Nothing AndAlso SettingsAndValues.SelectItems.Count > 0 Then
            Return True
        Else

            Return ActiveQueryBuilderHelper.HasSelect(GetSQLQuery())

        End If
    End Function

    Private Sub CancelButton_Click(sender As System.Object, e As System.EventArgs) Handles CloseButton.Click
        ' Close raises FormClosing, which with a Cancel result calls the callback immediately.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
        Me.Dispose()
    End Sub

#End Region

#Region " UI Generation "

    Private Sub TableLayoutPanel1_Scroll(sender As System.Object, e As System.Windows.Forms.ScrollEventArgs) Handles TableLayoutPanel1.Scroll
        'prevents controls from hiding the label part of control during scrolling
        TableLayoutPanel1.Invalidate()

    End Sub

    Private Sub ValueTextBox_Enter(sender As System.Object, e As System.EventArgs)
        ' Entering a box makes its row the focused one for the lookup button, the labels and Excel
        ' selection changes.
        EnableLookupButton(DirectCast(sender, Control))
    End Sub

    ''' <summary>
    ''' enable the lookup button based on whether the current parameter has lookup, leave the button disabled if not
    ''' </summary>
    ''' <param name="valueControl"></param>
    ''' <remarks></remarks>
    Private Sub EnableLookupButton(valueControl As Control)

        ' The Tag holds the row index set in GenerateUI.
        _focusedIndex = CInt(DirectCast(valueControl, TextBox).Tag)
        ParameterLabel.Text = VisibleParameters(_focusedIndex).DisplayName & Environment.NewLine
        ParameterDescriptionLabel.Text = VisibleParameters(_focusedIndex).Description & Environment.NewLine

        EnableLookupButton(VisibleParameters(_focusedIndex))

    End Sub

    ''' <summary>
    ''' Enables the button for connection parameters. For a parameter with a lookup query, it is
    ''' enabled only while the query builder is not being built, or when a lookup task exists.
    ''' Errors are traced and the button keeps its previous state.
    ''' </summary>
    Private Sub EnableLookupButton(param As Parameter)
        Try

            If (param.IsConnectionParam _
                OrElse (param.Lookup IsNot Nothing _
                    AndAlso param.Lookup.Query IsNot Nothing)) _
                    Then
                'only if its a connection param or there's a lookup query defined

                If ActiveQueryBuilderHelper.BuildingQueryBuilder = False Then
                    LookupButton.Enabled = True
                ElseIf param.IsConnectionParam Then
                    LookupButton.Enabled = True
                Else
                    LookupButton.Enabled = False
                End If

            ElseIf param.GenerateLookupTask IsNot Nothing Then

                LookupButton.Enabled = True

            Else
                LookupButton.Enabled = False

            End If

        Catch ex As Exception
            'Data Commands should not depend on whether lookup is enabled.
            Trace.WriteLine(ex.Message, "Error")

        End Try

    End Sub

    Private Sub ValueTextBox_Leave(sender As System.Object, e As System.EventArgs)
        ' The text is reformatted for input by the row's data type, saved into UserValues, and the
        ' row's label updated from the saved value.
        Dim index As Integer = CInt(CType(sender, TextBox).Tag)
        With CType(sender, TextBox)
            .Text = ExcelUserValueConverter.FormatForInput(.Text, VisibleParameters(index).DataType)
            Dim parameterIndex As Integer = CInt(.Tag)
            SetUserValue(parameterIndex)
            Dim userValue As String = SettingsAndValues.UserValues(parameterIndex)
            SetTypeLabelText(CType(sender, TextBox), userValue)
        End With
    End Sub

    ''' <summary>
    ''' Each row's panel holds the type label and the resolved-value label stacked at the same
    ''' point; the one brought to front is the one seen. An empty box shows the type, otherwise the
    ''' resolved value.
    ''' </summary>
    Private Overloads Sub SetTypeLabelText(valueBox As TextBox, userValue As String)

        With valueBox
            Dim frontLabel As System.Windows.Forms.Label
            ' Names come from the box name, e.g. "valueTextbox02" gives "panel02", "typeLabel02"
            ' and "typeLabel202".
            Dim valuePanel As Panel = DirectCast(TableLayoutPanel1.Controls(.Name.Replace(ValueTextBoxPrefix, "panel")), Panel)
            frontLabel = DirectCast(valuePanel.Controls(.Name.Replace(ValueTextBoxPrefix, "typeLabel")), Label)
            Dim resolvedValueLabel As Label = DirectCast(valuePanel.Controls(.Name.Replace(ValueTextBoxPrefix, "typeLabel2")), Label)
            If String.IsNullOrEmpty(.Text) Then
                resolvedValueLabel.Text = ""
            Else
                frontLabel = resolvedValueLabel
                FormatForDisplay(userValue, frontLabel)
            End If
            frontLabel.BringToFront()

        End With
    End Sub

    Public Sub SetQueryEditorButtonEnabled()
        ' Passing Nothing means the call is not tied to a text box, so the model preload and the
        ' button refresh always run.
        SetQueryEditorButtonEnabled(Nothing)
    End Sub

    Private Sub SetQueryEditorButtonEnabled(fromControl As Control)
        ' When the button is visible and editing is allowed, the model preload and the button
        ' refresh run only for calls from no control or from a connection-parameter box. Edits in
        ' other boxes leave the button alone. Otherwise the button is disabled.
        If QueryEditorButton.Visible Then
            Dim conn As Connection = getConnection()
            If (conn IsNot Nothing _
                    AndAlso enableQueryEditing(conn)) _
                    Then
                Dim tagIndex As Integer
                ' Convert.ToString of an untagged control gives an empty string, which fails
                ' TryParse, so such controls are skipped.
                If fromControl Is Nothing OrElse
                        (Int32.TryParse(Convert.ToString(fromControl.Tag), tagIndex) AndAlso
                        VisibleParameters(tagIndex).IsConnectionParam) Then
                    PreLoadModel(conn)
                    EnableQueryEditorButton(conn)
                End If
            Else
                QueryEditorButton.Enabled = False
            End If

        Else
            QueryEditorButton.Enabled = False
        End If

    End Sub

    Private Sub ValueTextBox_TextChanged(sender As System.Object, e As System.EventArgs)
        ' Ignored until Load finishes, and while AddOrRemoveFilterParams rebuilds the rows.
        If _loaded Then
            SetQueryEditorButtonEnabled(DirectCast(sender, Control))
        End If
    End Sub

    Private Delegate Sub EnableQueryEditorButtonDelegate()
    ''' <summary>
    ''' Shows "Loading..." and disables the button, then a background task re-enables it. If the
    ''' previous task is still running, no new one starts and that task finishes the job.
    ''' </summary>
    Private Sub EnableQueryEditorButton(conn As Connection)
        QueryEditorButton.Enabled = False
        QueryEditorButton.Text = "Loading..."

        If queryEditorTask Is Nothing OrElse queryEditorTask.IsCompleted Then
            queryEditorTask = factory.StartNew(Sub() LoadQueryEditorButton(conn))
        End If
    End Sub

    Private Sub LoadQueryEditorButton(conn As Connection)
        EnableQueryEditorButton()
    End Sub

    ''' <summary>
    ''' First called on a worker thread. It re-invokes itself on the UI thread when the form is
    ''' still valid. There it restores the caption, enables the button and refreshes the lookup
    ''' button for the focused box.
    ''' </summary>
    Private Sub EnableQueryEditorButton()
        Try
            If Me.InvokeRequired Then
                If Control_Drawing.Valid(Me) Then Me.Invoke(New EnableQueryEditorButtonDelegate(AddressOf EnableQueryEditorButton))
            Else
                QueryEditorButton.Text = GetString("InsightStrings", "Choose_Columns")

                QueryEditorButton.Enabled = True

                Dim focusedBoxes = From i As TextBox In TableLayoutPanel1.Controls.OfType(Of TextBox)()
                                   Where i.Focused
                                   Select i

                ' Refreshes the lookup button only when exactly one value box has focus.
                If focusedBoxes IsNot Nothing AndAlso focusedBoxes.Count = 1 Then
                    EnableLookupButton(focusedBoxes(0))
                End If


            End If

        Catch ODEx As ObjectDisposedException
            'ignore - this occurs when a dialog is loading and the data engine "finishes" a connection object that's not used by the querybuilder
        End Try

    End Sub

    Private Sub Options_Click(sender As System.Object, e As System.EventArgs) Handles Options.Click
        ' Opens the options dialog with the current Options object and object type.
        Using dialog As ArgumentsOptionsDialog = New ArgumentsOptionsDialog
            dialog.Show(SettingsAndValues.Options, XDIFObjectType)
        End Using
    End Sub

    Private Sub QueryEditor_Click(sender As System.Object, e As EventArgs) Handles QueryEditorButton.Click, ChooseColumnsToolStripMenuItem.Click

        Try

            ' Loads query items before the editor opens, so it starts from saved or default items.
            ' The form is hidden until the editor closes. Changed filter items may then add or
            ' remove parameter rows.
            Dim conn As Connection = Me.getConnection()

            If conn IsNot Nothing Then

                SetSelectSortFilterItems()

                Me.Opacity = 0

                Using editorDialog As ArgumentsQueryEditorTreeViewDialog = New ArgumentsQueryEditorTreeViewDialog
                    editorDialog.Connection = conn
                    editorDialog.SettingsAndValues = SettingsAndValues
                    editorDialog.XDIFObject = XDIFObject
                    editorDialog.ObjectType = XDIFObjectType

                    'history
                    editorDialog.AdditionalListSettings = AdditionalListSettings

                    editorDialog.ShowDialogUsingExcelContext()
                End Using

                ' Opacity runs from 0 to 1, so 1 makes the form fully visible again.
                Me.Opacity = 1

                If SettingsAndValues.FilterItems IsNot Nothing Then
                    Cursor.Current = Cursors.WaitCursor
                    Me.AddOrRemoveFilterParams(SettingsAndValues.FilterItems)
                    Cursor.Current = Cursors.Default
                End If

            End If

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' For an existing object, items come from the saved names, using the database model under the
    ''' connection lock. Column aliases are read from the destination range only when headers were
    ''' showing at first. With none found, or for a new object, the object's defaults are used.
    ''' Duplicates are removed before returning.
    ''' </summary>
    Private Function GetSelectItems() As SelectItemCollection
        Dim selectItems As SelectItemCollection = Nothing
        If isNew = False Then

            Using names As New NameManager(_uniqueId, New ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application, False))
                Dim currentConnection = getConnection(True)

                SyncLock currentConnection
                    selectItems = names.GetSelectItems(currentConnection.GetDBModel())
                End SyncLock

                Dim destinationRange As IRange = names.GetDestinationRange()
                If selectItems.Count > 0 AndAlso _wasShowingColumnHeaders Then
                    selectItems.LoadColumnAliasesFromRange(destinationRange, XDIFObjectType)
                End If
            End Using
        End If

        If selectItems Is Nothing OrElse selectItems.Count = 0 Then
            Try
                selectItems = XDIFObject.GetSelectItems(getConnection(True))
            Catch ex As Exception When TypeOf ex IsNot SystemException
                Throw New InsightException(String.Format(GetString("Messages\ListsAndTables", "Generic_Error"), XDIFObject.GetTypeDescription, XDIFObject.GetShortDescription()) & Environment.NewLine & Environment.NewLine & ex.Message, ex.InnerException)
            End Try
        End If

        selectItems.DeDuplicate()
        Return selectItems
    End Function

    Private Function GetSortItems() As SortItemCollection

        Dim sortItems As SortItemCollection = Nothing
        ' Existing objects read saved sort items under the connection lock; new objects take the
        ' object's defaults.
        If isNew = False Then
            Using names As New NameManager(_uniqueId, New ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application, False))
                Dim currentConnection = getConnection(True)
                SyncLock currentConnection
                    sortItems = names.GetSortItems(currentConnection.GetDBModel())
                End SyncLock
            End Using
        Else
            sortItems = XDIFObject.GetSortItems(getConnection(True))
        End If

        sortItems.DeDuplicate()
        Return sortItems

    End Function

    Private Function GetFilterItems() As FilterItemCollection
        ' Never Nothing: a new object gets an empty collection.
        Dim filterItems As New FilterItemCollection()
        If isNew = False Then
            Using names As New NameManager(_uniqueId, New ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application, False))
                filterItems.AddRange(names.GetFilterItems(getConnection(True)))
            End Using
        End If

        Return filterItems
    End Function

    Private Overloads Function getConnection() As Connection
        ' Returns Nothing instead of throwing when the connection lookup fails.
        Return getConnection(False)
    End Function

    Private Overloads Function getConnection(throwExceptions As Boolean) As Connection

        ' Nothing when no connection number can be resolved. An InsightException from
        ' ConnectionManager is rethrown only when throwExceptions is True. Other exceptions, such
        ' as the ArgumentException from getConnectionNo, pass through either way.
        Dim index = getConnectionNo()
        If index Is Nothing Then
            Return Nothing
        Else
            Dim currentConnection As Connection
            Try
                currentConnection = ConnectionManager.GetConnection(CInt(index))
            Catch ex As InsightException
                If throwExceptions Then Throw

                Return Nothing
            End Try
            Return currentConnection

        End If

    End Function


    ''' <summary>
    ''' For a new object, the connection must allow editing, the object must support it, and the
    ''' provider must support the query builder or the result query must list its tables. Existing
    ''' objects use the data object's own setting.
    ''' </summary>
    Private Function enableQueryEditing(conn As Connection) As Boolean
        If conn Is Nothing Then Return False

        Dim result As Boolean

        If isNew Then
            result = (conn.AllowQueryEditing AndAlso XDIFObject.SupportsConnection(conn) _
                      AndAlso (conn.DataProvider.SupportsQueryBuilder OrElse XDIFObject.ResultQuery.UsedTables IsNot Nothing))
        Else
            result = DataObject.AllowQueryEditing
        End If

        Return result

    End Function

    ''' <summary>
    ''' preload the model when parameter loses focus and is a connection param
    ''' </summary>
    ''' <param name="conn"></param>
    ''' <remarks></remarks>
    Private Sub PreLoadModel(conn As Connection)
        ' Loads the database model on a background task under the connection lock, so later
        ' GetDBModel calls can reuse it; failures are only traced.
        Dim t As New System.Threading.Tasks.TaskFactory
        t.StartNew(
            Sub()
                SyncLock conn
                    conn.GetDBModel()
                End SyncLock
            End Sub).ContinueWith(Sub(t1) Trace.WriteLine(t1.Exception.Flatten.InnerException.Message, "Error"), Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted)

    End Sub

    ''' <summary>
    ''' Rebuilds every row from scratch. Each visible parameter gets five columns: name label (bold
    ''' if required), value box, range button, "=" label, and a panel with the type and
    ''' resolved-value labels. Control names and tags carry the row index. The group box is then
    ''' sized to show at most five rows.
    ''' </summary>
    Private Sub GenerateUI()

        Try
            ' group box name
            If TypeOf XDIFObject Is Configuration.Function Then
                FunctionGroupBox.Text = XDIFObject.Name
            Else
                FunctionGroupBox.Text = XDIFObject.DisplayName
            End If

            ' Additional-object mode hides both the query editor button and the options button.
            If Me.AditionalObjectMode Then QueryEditorButton.Visible = False Else QueryEditorButton.Visible = XDIFObject.IsQueryEditPossible
            If Me.AditionalObjectMode Then Options.Visible = False Else Options.Visible = True
            FunctionDescriptionLabel.Text = XDIFObject.Description()

            ' Studio mode hides options; otherwise only the listed object types show them.
            If InsightStudioMode Then
                Options.Visible = False
            Else
                Select Case XDIFObjectType
                    Case XDIFObjectType.StoredProcedure, XDIFObjectType.TableValuedFunction, XDIFObjectType.Column, XDIFObjectType.DirectList, XDIFObjectType.Argument, XDIFObjectType.Table, XDIFObjectType.Data
                        Options.Visible = True
                    Case Else
                        Options.Visible = False
                End Select
            End If

            Dim showColumnHeadersVisible As Boolean = TypeOf XDIFObject Is Configuration.Table
            ShowColumnHeadersMenuItem.Visible = showColumnHeadersVisible

            If SettingsAndValues IsNot Nothing Then
                ShowColumnHeadersMenuItem.Checked = SettingsAndValues.Options.ShowColumnHeaders
                ApplyDefaultTableStyleMenuItem.Checked = SettingsAndValues.Options.ApplyDefaultTableStyle
                ShowColumnHeadersMenuItem.Checked = SettingsAndValues.Options.ShowColumnHeaders
            End If

            With TableLayoutPanel1
                Using g As Graphics = Me.CreateGraphics
                Dim dpiX As Single = g.DpiX
                .SuspendLayout()
                Me.SuspendLayout()

                .Controls.Clear()
                ' Resetting RowCount to 0 makes each new row's index equal the parameter's
                ' position in VisibleParameters and in UserValues.
                .RowCount = 0
                .ColumnCount = 5
                .AutoScrollMinSize = New Size(0, CInt(FunctionGroupBox.Height - 50))

                .ColumnStyles.Insert(0, New ColumnStyle())
                .ColumnStyles.Insert(1, New ColumnStyle())
                .ColumnStyles.Insert(2, New ColumnStyle())
                .ColumnStyles.Insert(3, New ColumnStyle())
                .ColumnStyles.Insert(4, New ColumnStyle())

                Dim lookupButtonHeight As Integer = 27

                For Each param As Parameter In VisibleParameters

                    ' RowCount before the increment below is this parameter's index.
                    Dim currentRow As Integer = .RowCount
                    Dim paramLabel As New Label()
                    With paramLabel
                        .Text = param.DisplayName
                        If param.IsRequired Then
                            .Font = New System.Drawing.Font(paramLabel.Font, FontStyle.Bold)
                        End If
                        .TextAlign = ContentAlignment.MiddleRight
                        ' Caps the label at one line of its font's height, at any width.
                        .MaximumSize = New Size(SystemInformation.VirtualScreen.Width, CInt(Math.Ceiling(.Font.GetHeight(g))))
                        ' Scaled by horizontal DPI, e.g. 120 at 144 dpi gives 180.
                        .MinimumSize = New Size(GetDimensionByDPI(120, dpiX), 0)
                        .AutoSize = True
                        .Anchor = AnchorStyles.Right
                        .Margin = New Padding(3, 0, 3, 0)
                    End With

                    Dim valueTextbox As New TextBox
                    With valueTextbox
                        .Anchor = AnchorStyles.Right
                        .BorderStyle = BorderStyle.FixedSingle
                        .Name = ValueTextBoxPrefix & TableLayoutPanel1.RowCount.ToString("00")
                        .TextAlign = HorizontalAlignment.Left
                        .Tag = currentRow
                        .MinimumSize = New Size(GetDimensionByDPI(190, dpiX), 0)
                        .Padding = New Padding(0)
                        ' Embedded parameters cannot be edited.
                        If param.Type = ParameterType.Embedded Then
                            .Enabled = False
                            .Text = "1"
                        End If
                        ' The box starts with the stored value converted for display by
                        ' GetPreviouslyEnteredUserValue.
                        .Text = ExcelUserValueConverter.FormatForInput(GetPreviouslyEnteredUserValue(currentRow), param.DataType)
                        .AutoSize = False
                        AddHandler .Enter, AddressOf ValueTextBox_Enter
                        AddHandler .Leave, AddressOf ValueTextBox_Leave
                        AddHandler .TextChanged, AddressOf ValueTextBox_TextChanged
                        If currentRow = 0 Then
                            Dim lookupOffset As Integer
                            lookupOffset = valueTextbox.Location.Y
                        ElseIf currentRow = 4 Then
                            Dim plotHeight As Integer
                            plotHeight = valueTextbox.Location.Y + valueTextbox.Height
                        End If
                        .Margin = New Padding(3, 0, 3, 0)
                    End With

                    Dim RefButton As New RefEditButtonControl

                    With RefButton
                        AddHandler .Click, AddressOf RefeditButtonClick
                        ' RefeditButtonClick reads this row index back from the Tag.
                        .Tag = TableLayoutPanel1.RowCount
                        .TabStop = False
                        .AutoSize = True
                        .Height = valueTextbox.Height
                        .Anchor = AnchorStyles.Left
                        .Padding = New Padding(0)
                        .Margin = New Padding(0, 0, 3, 0)
                    End With


                    Dim equalsLabel As New Label

                    With equalsLabel
                        .Text = "="
                        .Font = New System.Drawing.Font(paramLabel.Font, FontStyle.Bold)
                        .TextAlign = ContentAlignment.MiddleLeft
                        .Anchor = AnchorStyles.Left
                        .AutoSize = True
                        .Margin = New Padding(3, 0, 3, 0)
                    End With


                    Dim ParamTypeTextBoxPanel As New Panel()
                    Dim typeLabel As New Label()
                    Dim resolvedValueLabel As New Label()

                    With ParamTypeTextBoxPanel
                        .Name = "panel" & TableLayoutPanel1.RowCount.ToString("00")
                        .Height = valueTextbox.Height
                        .Margin = New Padding(0)
                        .Padding = New Padding(0)
                        ' Both labels sit at (0,0) inside the panel, on top of each other;
                        ' SetTypeLabelText chooses which one is in front.
                        .Controls.Add(typeLabel)
                        .Controls.Add(resolvedValueLabel)
                        typeLabel.Location = New Point(0, 0)
                        resolvedValueLabel.Location = New Point(0, 0)
                    End With


                    With typeLabel
                        .Text = "type"
                        .Name = "typeLabel" & TableLayoutPanel1.RowCount.ToString("00")
                        .Font = New System.Drawing.Font(paramLabel.Font, FontStyle.Bold)
                        .TextAlign = ContentAlignment.MiddleLeft
                        .ForeColor = Color.Silver
                        .AutoSize = False
                        .AutoEllipsis = True
                        .Anchor = AnchorStyles.Right
                        .Margin = New Padding(3, 0, 3, 0)
                        .MinimumSize = New Size(GetDimensionByDPI(205, dpiX), 0)
                    End With

                    With resolvedValueLabel
                        .Text = ""
                        .Name = "typeLabel2" & TableLayoutPanel1.RowCount.ToString("00")
                        .Font = New System.Drawing.Font(paramLabel.Font, FontStyle.Regular)
                        .TextAlign = ContentAlignment.MiddleLeft
                        .ForeColor = Color.Silver
                        .AutoSize = False
                        .AutoEllipsis = True
                        .Anchor = AnchorStyles.Right
                        .Margin = New Padding(3, 0, 3, 0)
                        .MinimumSize = New Size(GetDimensionByDPI(205, dpiX), 0)
                    End With

                    With TableLayoutPanel1
                        .RowCount += 1 ' row count must be greater than the number of items in the RowStyles collection
                        ' Every row style is AutoSize, so inserting each at position 0 keeps them
                        ' all the same.
                        .RowStyles.Insert(0, New RowStyle(SizeType.AutoSize))
                        .Controls.Add(paramLabel, 0, currentRow)
                        .Controls.Add(valueTextbox, 1, currentRow)
                        ' In studio mode there is no range button, and the box keeps its own
                        ' height.
                        If InsightStudioMode = False Then .Controls.Add(RefButton, 2, currentRow)
                        If InsightStudioMode = False Then valueTextbox.Height = RefButton.Height - 1
                        .Controls.Add(equalsLabel, 3, currentRow)
                        .Controls.Add(ParamTypeTextBoxPanel, 4, currentRow)

                        ' The type label shows the enum name in lower case, e.g. "string", or
                        ' "any" for DataType.Any.
                        Dim datatypeText As String = If(param.DataType = DataType.Any, "any", param.DataType.ToString.ToLower)

                        typeLabel.Text = datatypeText

                        ' Shows the type or the resolved value for the row's stored user value.
                        SetTypeLabelText(valueTextbox, SettingsAndValues.UserValues(currentRow))

                    End With
                    ' Row height including margins, used below as the scroll step.
                    lookupButtonHeight = RefButton.Height + RefButton.Margin.Top + RefButton.Margin.Bottom

                Next

                .Padding = New Padding(0)
                .Margin = New Padding(3, 3, 3, 3)
                .Dock = DockStyle.Fill
                .AutoSize = True
                .AutoSizeMode = AutoSizeMode.GrowOnly
                Dim vt_width = SystemInformation.VerticalScrollBarWidth
                ' Reserves the vertical scrollbar's width on the right, so the last column is not
                ' covered.
                .Padding = New Padding(0, 0, vt_width, 0)
                .RowCount += 1
                ' add a row to prevent right column from squishing if the width of the description is larger than what the control length can handle
                .RowStyles.Insert(0, New RowStyle(SizeType.AutoSize))

                .ResumeLayout()
                FunctionGroupBox.Padding = New Padding(3, 3, 3, 5)

                ' Sums at most the first five row heights, so more rows scroll. E.g. five 27-pixel
                ' rows give 135, plus 7, margins 3+3 and padding 3+5, for 156 before DPI
                ' adjustment.
                Dim paramTableHeight As Integer = Enumerable.Sum(.GetRowHeights.Take(5))
                paramTableHeight += 7 + .Margin.Top + .Margin.Bottom + FunctionGroupBox.Padding.Top +
                                 FunctionGroupBox.Padding.Bottom

                paramTableHeight = GetExtraGroupBoxHeightByDPI(paramTableHeight)
                FunctionGroupBox.MinimumSize = New Size(0, paramTableHeight)
                FunctionGroupBox.MaximumSize = New Size(SystemInformation.VirtualScreen.Width, paramTableHeight)

                .VerticalScroll.LargeChange = lookupButtonHeight
                .VerticalScroll.SmallChange = lookupButtonHeight

                Me.ResumeLayout()
                End Using

            End With
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scales a 96-dpi size, e.g. 190 at 120 dpi is 237.5, which CInt rounds half to even as 238.
    ''' </summary>
    Private Shared Function GetDimensionByDPI(dimension As Integer, dpi As Single) As Integer
        'see http://msdn.microsoft.com/en-us/library/ms969894.aspx#winforms_dpi_awareness_random_places_in_the_codebase
        Return CInt(dimension * dpi / 96)
    End Function

    ''' <summary>
    ''' Uses the form's vertical DPI; below 96 it subtracts, e.g. 72 dpi takes 3 off.
    ''' </summary>
    Private Function GetExtraGroupBoxHeightByDPI(height As Integer) As Integer
        Using g As Graphics = Me.CreateGraphics
            'Increase extra group box height as DPI increases
            ' at 192 dpi, default group box height is too small by 12. Each 24 dpi unit adds 3 to existing box height
            Return height + CInt((g.DpiY - 96) / 8)
        End Using
    End Function

    ''' <summary>
    ''' Turns a stored user value into box text. Out-of-range indexes, Nothing and DBNull give empty
    ''' text. Collections become a local array literal. Plain strings matching their literal are
    ''' shown quoted. Anything else is converted to the local formula culture, with leading "=" or
    ''' "@" and the active sheet name stripped.
    ''' </summary>
    Private Function GetPreviouslyEnteredUserValue(index As Integer) As String

        CustomContract.Requires(index >= 0)
        Dim result As String = String.Empty

        If SettingsAndValues IsNot Nothing AndAlso SettingsAndValues.UserValues IsNot Nothing AndAlso index < SettingsAndValues.UserValues.Count Then
            Dim tmpStr = SettingsAndValues.UserValues(index)
            If tmpStr Is Nothing Then Return result

            Dim value As Object = UserValuesManager.ResolveValue(tmpStr, DataType.Any, True)
            ' For an error value, tmpStr becomes the error text, which the last branch below
            ' converts.
            If UserValuesManager.IsError(value, False) Then tmpStr = UserValuesManager.ResolveError(value).ToString

            If value Is DBNull.Value Then
                result = ""
            ElseIf TypeOf value Is ICollection Then
                Dim coll As ICollection = DirectCast(value, ICollection)

                result = CreateLocalArrayString(coll)
                result = result.TrimStart("="c, "@"c)

            Else
                Dim substr As String = tmpStr.ToString.TrimStart("="c)
                ' For example, a stored ="North" gives substr "North" in quotes; trimming the
                ' quotes matches the value North, so the box shows it quoted again. A stored "="
                ' or empty value gives an empty box.
                If substr.Trim(""""c).Equals(value) And TypeOf value Is String Then
                    If InsightStudioMode Then
                        result = substr
                    ElseIf value.ToString = "=" Or value.ToString = String.Empty Then
                        result = ""
                    Else
                        result = """" & value & """"
                    End If
                Else
                    Try
                        result = ExcelUserValueConverter.FormulaConverter.ToLocalCulture(tmpStr.ToString)
                    Catch e As System.Runtime.InteropServices.COMException
                        Trace.WriteLine(String.Format("Unable to convert value to UI culture - {0}", tmpStr))
                        ' A COM failure during culture conversion shows "#VALUE!" in the box
                        ' instead of failing the whole row.
                        result = "#VALUE!"
                    End Try
                    result = result.TrimStart("="c, "@"c)
                    ' E.g. =Data!A1 with Data as the active sheet ends up as A1.
                    result = StripActiveSheet(result)
                End If

            End If
        End If

        Return result

    End Function
#End Region

#Region " Property Value Setters "

    ''' <summary>
    ''' Reads the row's box, converts it with FormatForSave and stores it at the same index, so
    ''' UserValues must already hold that index.
    ''' </summary>
    Private Sub SetUserValue(index As Integer)
        Dim ctrl As Control = TableLayoutPanel1.Controls(ValueTextBoxPrefix + index.ToString("00"))

        Dim userValue As String = ExcelUserValueConverter.FormatForSave(ctrl.Text)
        SettingsAndValues.UserValues(index) = userValue

    End Sub

    Private Sub SetUserValueAndDisplayResolved(valueBox As TextBox)
        'update user value then resolved value for textbox
        Dim index As Integer = CType(valueBox.Tag, Integer)
        SetUserValue(index)
        Dim userValue As String = SettingsAndValues.UserValues(index)
        Me.SetTypeLabelText(valueBox, userValue)

    End Sub

    Private Sub FormatForDisplay(value As String, resolvedValueLabel As Label)

        ' The row index comes from the label name's last two characters, e.g. "typeLabel203" gives
        ' 3.
        Dim index As Integer = CInt(resolvedValueLabel.Name.Substring(resolvedValueLabel.Name.Length - 2, 2))
        Dim paramDataType As DataType = VisibleParameters(index).DataType

        Dim o As Object = UserValuesManager.ResolveValue(value, paramDataType, False)

        ' For an error, the localized error text is shown when the box holds just that error;
        ' anything else shows "Invalid". Both are shown in red.
        If UserValuesManager.IsError(o, False) Then
            Dim textBoxValue As String = value.TrimStart(New Char() {"="c, "@"c})
            Dim message As String = UserValuesManager.ResolveError(o).ToString
            If textBoxValue = message Then
                Dim s As String = ExcelUserValueConverter.FormulaConverter.ToLocalCulture(message)
                resolvedValueLabel.Text = s.TrimStart(New Char() {"="c, "@"c})
            Else
                resolvedValueLabel.Text = "Invalid"
            End If
            resolvedValueLabel.ForeColor = Color.Red
        Else
            ' Nothing, DBNull and empty strings fall through to the block below.
            If o Is Nothing OrElse DBNull.Value.Equals(o) OrElse o.Equals(String.Empty) Then
                ' Do nothing.
            Else
                Dim str As String = value.ToString()
                Dim nDoubleQuotes As Integer = CType(str, IEnumerable(Of Char)) _
                    .Count(Function(ch) ch = """"c)

                ' A number typed in quotes, such as "5", resolves to 5 but stays quoted, so text
                ' and numbers look different. Unquoted numbers are shown as Double, strings gain
                ' quotes, and collections become array literals.
                If IsNumeric(o) AndAlso nDoubleQuotes > 0 Then
                    o = """" & o.ToString() & """"
                ElseIf TypeOf (o) Is Boolean Then

                ElseIf IsNumeric(o) Then
                    o = Double.Parse(o.ToString)
                ElseIf TypeOf (o) Is Date Then

                ElseIf TypeOf (o) Is String Then
                    o = """" & o.ToString & """"
                ElseIf TypeOf (o) Is System.Collections.IEnumerable Then
                    'changing from alternating , ; " to alternating , ;
                    o = CreateLocalArrayString(DirectCast(o, System.Collections.IEnumerable))
                End If


                resolvedValueLabel.Text = o.ToString()
                resolvedValueLabel.ForeColor = Color.Black
                Return

            End If

            ' Reached only for Nothing, DBNull or an empty string. Nothing, or an empty string
            ' stored as anything other than "=", shows "" (two quotes). In studio mode it shows
            ' the stored text with every "=" removed, in quotes. DBNull leaves the label as it
            ' was.
            If (o Is Nothing) OrElse ((TypeOf (o) Is String) AndAlso (value.ToString <> "=")) Then
                If InsightStudioMode = True Then
                    value = value.ToString.Replace("=", "")
                    resolvedValueLabel.Text = """" & value.ToString() & """"
                Else

                    resolvedValueLabel.Text = """" & "" & """"
                End If

                resolvedValueLabel.ForeColor = Color.Black
            End If

        End If
    End Sub

    ''' <summary>
    ''' Arguments always use connection 0. Without a connection parameter, the object's ConnectionNo
    ''' must parse as an integer, or ArgumentException is thrown. With one, its default value wins,
    ''' then the number its box resolves to, else Nothing. The parameter is searched in all of the
    ''' object's parameters, visible or not.
    ''' </summary>
    Private Function getConnectionNo() As Integer?

        Dim result As Integer = -1
        Dim cp = XDIFObject.Parameters.Where(Function(item) item.IsConnectionParam).FirstOrDefault

        If XDIFObjectType = Configuration.XDIFObjectType.Argument Then
            result = 0
        Else

            If cp Is Nothing Then
                If Int32.TryParse(XDIFObject.ConnectionNo, result) Then
                    'Use the same connection that was used during Lookup (in the ACTION), instead of the connectionNO from the Connection tab
                    'Currently Connecion formula creates a runtime query, falls back on Connection number from the Connection Tab
                    Return result
                Else
                    Throw New ArgumentException("A valid connection number does not exist.")
                End If
            Else 'Connection is a parameter
                'When there is a default value, use the default value. 
                If cp.DefaultValue IsNot Nothing _
                     AndAlso Int32.TryParse(cp.DefaultValue.ToString(), result) Then
                    Return result
                ElseIf Int32.TryParse(GetConnectionNoFromTextBox(cp.Name), result) Then
                    Return result
                Else
                    Return Nothing
                End If
            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' Finds the row by parameter name. When it is not visible, the index is -1, no box matches and
    ''' "#Invalid" is returned, which fails integer parsing. Blank gives "". Integer text is kept.
    ''' Other text is evaluated in Excel: a range yields a cell value, an error returns the original
    ''' text, anything else its string.
    ''' </summary>
    Private Function GetConnectionNoFromTextBox(paramName As String) As String
        Dim id As Integer = VisibleParameters.ToList().FindIndex(Function(param) param.Name = paramName)

        Dim c() As Control = TableLayoutPanel1.Controls.Find(ValueTextBoxPrefix & id.ToString("00"), False)

        Dim result = "#Invalid"
        If c.Count > 0 AndAlso c(0).GetType Is GetType(TextBox) Then
            Dim textBoxText = DirectCast(c(0), TextBox).Text

            If String.IsNullOrWhiteSpace(textBoxText) Then
                result = ""
            Else
                Dim intResult As Integer
                If Int32.TryParse(textBoxText, intResult) Then
                    result = intResult.ToString()
                Else
                    Dim resolved As Object = ExcelProviders.Application.Evaluate(textBoxText)
                    If TypeOf resolved Is IRange Then
                        result = CStr(DirectCast(resolved, IRange).Cells.Item(1, -1).Value(XlRangeValueDataType.xlRangeValueDefault))
                    ElseIf UserValuesManager.IsError(resolved, False) Then
                        result = textBoxText
                    Else
                        result = CStr(resolved)
                    End If
                End If
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Builds "SELECT DISTINCT column FROM table" sorted on that column. When a lookup definition
    ''' of the table includes this column, select items are added for that definition; only the
    ''' first matching definition is used.
    ''' </summary>
    Private Function GetLookupQueryText(column As DBColumn, conn As Connection) As String

        Dim selectItems As New SelectItemCollection
        selectItems.Add(New SelectItem(column, {column.Table}))

        ' Update the rest of the dblookups if the lookup info consists of the target DBColumn.
        If column.Table.DBLookupInfos IsNot Nothing Then
            For Each lookupInfo In column.Table.DBLookupInfos
                If lookupInfo.DBColumnInfos IsNot Nothing Then
                    Dim columnInfoCollection = New NamedConfigurationNodeCollection(Of DBColumnInfo)(lookupInfo.DBColumnInfos)
                    If columnInfoCollection.Contains(column.Name) Then
                        For Each columnInfo As DBColumnInfo In columnInfoCollection
                            If selectItems.Any(Function(selectItem) selectItem.Column.Name = columnInfo.Name) = False Then
                                selectItems.Add(New SelectItem(New DBColumn(column, column.Table)))
                            End If
                        Next

                        Exit For
                    End If
                End If
            Next
        End If


        Dim sortItems As New SortItemCollection
        sortItems.Add(New SortItem(column, {column.Table}))

        Return ActiveQueryBuilderHelper.SetFields(String.Format("SELECT DISTINCT {0} FROM {1}", column.Name, column.Table.TableName), conn, selectItems, sortItems)

    End Function

    Private Function GetParameter(paramName As String, filterItem As FilterItem, originalParams As ParameterCollection) As Parameter
        'use customLookupQueryText if it is set and belongs to my filterItem (if not, this is a new fileterItem added after the
        'last "Choose Formula" time was pressed)
        'otherwise, calculate it now based on filterItem
        Dim conn As Connection = getConnection()
        ' The lookup text is built on a thread-pool task, so creating the parameter does not wait
        ' for the query builder.
        Dim lookupTask As Task(Of ParameterLookup) = System.Threading.Tasks.Task.Run(Function()
                                                                                         Dim lookupQueryText = GetLookupQueryText(filterItem.Column, conn)
                                                                                         Return New ParameterLookup(lookupQueryText, originalParams, XDIFObject.ConnectionNo)
                                                                                     End Function)

        Return New Parameter(paramName, filterItem, conn, lookupTask)

    End Function

#Region " Filter related Members "

    ''' <summary>
    ''' Merges filter parameters after the object's own visible parameters: filter i belongs at
    ''' position visibleCount + i. New positions are appended, changed filters replace or insert a
    ''' parameter, and leftovers at the end are removed. User values are rebuilt by parameter, with
    ''' "=" for new ones. Rows are regenerated only when something changed.
    ''' </summary>
    Private Sub AddOrRemoveFilterParams(filters As FilterItemCollection)

        'eliminate all older annotations inside FilterItems
        Dim visibleCount As Integer = (From p As Parameter In XDIFObject.Parameters.OfType(Of Parameter)
                                       Where p.IsVisible).Count

        ' Filter equality follows the connection provider's case sensitivity.
        Dim comparer As New FilterItemComparer(True, getConnection.DataProvider.CaseSensitive, True)
        ' Lookups receive a clone of the object's parameters.
        Dim origParams As ParameterCollection = XDIFObject.Parameters.Clone()

        Dim changed As Boolean = False
        Dim tempParamsList As List(Of Parameter) = New List(Of Parameter)(VisibleParameters)
        Dim visibleParamDictionary As New Dictionary(Of Parameter, String)

        ' Maps each current parameter, earlier filter parameters included, to its value, so values
        ' follow their parameter when positions shift.
        For i As Integer = 0 To VisibleParameters.Count - 1 Step 1
            visibleParamDictionary.Add(VisibleParameters(i), SettingsAndValues.UserValues(i))
        Next

        For filterIndex = visibleCount To visibleCount + filters.Count - 1 Step 1
            Dim filter = filters(filterIndex - visibleCount)

            ' The name is made unique against the names already in the working list.
            Dim filterText = FilterItemCollection.GetUniqueParamName(filter, tempParamsList.Select(Function(p) p.Name))
            ' An existing parameter with that name decides below whether a changed filter replaces
            ' it in place or a new one is inserted.
            Dim filterParam = VisibleParameters(filterText, True)
            Dim filterIndexInVisibleParam = -1
            If filterParam IsNot Nothing Then
                filterIndexInVisibleParam = tempParamsList.IndexOf(filterParam)
                If filterIndexInVisibleParam = -1 Then
                    'The filter doesn't change in FilterParameter so it cannot find the old parameter in tempParamList
                    filterIndexInVisibleParam = VisibleParameters.IndexOf(filterParam)
                End If
            End If

            ' A position past the end of the list means this filter is new.
            If filterIndex > tempParamsList.Count - 1 Then
                'Added filter item
                Dim newParam = GetParameter(filterText, filter, origParams)
                tempParamsList.Add(newParam)
                If filterIndexInVisibleParam = -1 Then
                    ' A value is carried over only when UserValues already has an entry at that
                    ' position, e.g. one sized in by Show.
                    If filterIndex < SettingsAndValues.UserValues.Count Then
                        visibleParamDictionary.Add(newParam, SettingsAndValues.UserValues(filterIndex))
                    End If
                End If

                changed = True
            ElseIf tempParamsList(filterIndex).FilterItem Is Nothing _
                 OrElse Not comparer.Equals(filter, tempParamsList(filterIndex).FilterItem) Then
                Dim newParam = GetParameter(filterText, filter, origParams)
                If filterIndexInVisibleParam >= 0 Then
                    tempParamsList(filterIndex) = newParam
                Else
                    tempParamsList.Insert(filterIndex, newParam)
                End If
                changed = True
            End If
        Next

        'Remove the old FilterItem params
        While tempParamsList.Count > visibleCount + filters.Count
            tempParamsList.RemoveAt(tempParamsList.Count - 1)
            changed = True
        End While

        ' Replaces the cache behind VisibleParameters, so every index-based lookup now sees the
        ' merged list.
        _visibleParams = New ParameterCollection(XDIFObject, tempParamsList)
        Dim userValueList As New List(Of String)
        For Each param As Parameter In tempParamsList
            If visibleParamDictionary.ContainsKey(param) Then
                userValueList.Add(visibleParamDictionary(param))
            Else
                userValueList.Add("=")
            End If
        Next
        SettingsAndValues.UserValues = userValueList

        If changed Then
            ' _loaded is False during the rebuild, so TextChanged handlers do nothing while rows
            ' are recreated.
            _loaded = False
            GenerateUI()
            _loaded = True
        End If
    End Sub

#End Region

    Private Shared Function StripActiveSheet(text As String) As String
        'This replaces sheet names even if the user explicitely specifies them

        Dim ActivesheetName As String = ExcelProviders.Application.ActiveSheet.Name

        'if the "paste link" has been done on same sheet where the list is going to be populated
        'remove the sheetname from formula

        If text.Contains(ActivesheetName & "'!") Or text.Contains(ActivesheetName & "!") Then
            ' Removes both forms of the prefix, e.g. with active sheet My Data, 'My Data'!A1
            ' becomes A1.
            Dim replacedText As String = text.Replace(ActivesheetName & "!", "")
            Return replacedText.Replace("'" & ActivesheetName & "'!", "")
        Else

            'user has explicitly specified a sheet name or a external reason 
            Return text
        End If

    End Function

#End Region

#Region "Range Selection"

    ''' <summary>
    ''' Last selection seen; set on Load and on each change, and compared with the next one to skip
    ''' repeats.
    ''' </summary>
    Private _currentSelection As IRange

    ''' <summary>
    ''' Puts each new Excel selection into the focused row's box. It is ignored when the selection
    ''' is not a range, is in a different workbook from the recorded one, or has the same address
    ''' and sheet. The address gets a sheet prefix when its sheet differs from the destination
    ''' sheet.
    ''' </summary>
    Private Sub Excel_SheetSelectionChange(Sh As IWorksheet, Target As IRange)
        Dim currentRange As IRange = TryCast(ExcelProviders.Application.Selection, IRange)
        If currentRange Is Nothing Then Return
        If _currentSelection IsNot Nothing AndAlso Sh.Parent.Name.Equals(_currentSelection.Worksheet.Parent.Name, StringComparison.OrdinalIgnoreCase) = False Then
            Return
        End If

        currentRange = currentRange.AsRefEditRange

        Dim currentAddress As String = currentRange.Address(True, True, XlReferenceStyle.xlA1, False, Nothing)
        Dim currentSheetname As String = currentRange.Worksheet.Name
        If _currentSelection Is Nothing OrElse currentAddress <> _currentSelection.Address(True, True, XlReferenceStyle.xlA1, False, Nothing) OrElse currentSheetname <> _currentSelection.Worksheet.Name Then
            _currentSelection = currentRange

            Dim focusedBox As TextBox = DirectCast(TableLayoutPanel1.Controls(ValueTextBoxPrefix & _focusedIndex.ToString("00")), TextBox)
            If focusedBox IsNot Nothing Then
                If DataObject IsNot Nothing AndAlso DataObject.DestinationRange IsNot Nothing AndAlso DestinationSheetName.Equals(currentSheetname, StringComparison.OrdinalIgnoreCase) = False Then
                    currentAddress = RangeHelpers.GetWorksheetRangeAddress(currentRange)
                End If

                focusedBox.Text = currentAddress
            End If
        End If
    End Sub

#End Region

    Private Sub Application_ThreadException(sender As Object, e As Threading.ThreadExceptionEventArgs)
        Throw e.Exception
    End Sub

    Private Sub ArgumentsDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The Invoke waits on a worker thread, so the query editor check runs on the UI thread
        ' only after the Shown handler has returned.
        factory.StartNew(Sub()
                             If Control_Drawing.Valid(Me) Then
                                 Invoke(Sub() SetQueryEditorButtonEnabled())
                             End If
                         End Sub)
    End Sub
End Class
End Namespace
