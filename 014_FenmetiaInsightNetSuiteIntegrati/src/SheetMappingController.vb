' Drives the per-sheet mapping editor, a form whose view raises events that this controller
' answers by editing a shared view model and showing table-picker or rename dialogs, plus a tree
' control that displays the mappings as a hierarchy. ShowForm must run first: it takes the active
' sheet's mappings, wires the view's events and shows the form. Every edit goes to
' MappingViewModel.SheetMappings, and closing the form saves that list for the sheet, unwiring the
' events only if the save succeeds. The tree nests mappings by ParentId under the mapping whose Id
' matches, and follows list additions and deletions when its source is an IBindingList.
Imports System.ComponentModel.DataAnnotations
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Runtime.InteropServices

Partial Public Class SheetMappingController

    Private _Application As IApplication
    Private _MappingTypeService As IMappingTypeService
    Private _TableService As ITableService
    Private _SheetMappingService As ISheetMappingService
    Private _SheetName As String

    ''' <summary>
    ''' Public entry point; the private constructor runs first and captures the active sheet's name,
    ''' so it must be called while the intended sheet is active.
    ''' </summary>
    Public Sub New(application As IApplication, sheetMappingService As ISheetMappingService, mappingTypeService As IMappingTypeService, tableService As ITableService)
        Me.New(application)

        _SheetMappingService = sheetMappingService
        _MappingTypeService = mappingTypeService
        _TableService = tableService
    End Sub

    Private Sub New(application As IApplication)
        _Application = application
        ' The sheet name is fixed here, so load, save and new mappings all use the sheet that was
        ' active at construction, even if the user later switches sheets.
        _SheetName = Me.Application.ActiveSheet.Name
    End Sub

    Private ReadOnly Property Application As IApplication
        Get
            Return _Application
        End Get
    End Property

    Private ReadOnly Property MappingTypeService As IMappingTypeService
        Get
            Return _MappingTypeService
        End Get
    End Property

    Private ReadOnly Property TableService As ITableService
        Get
            Return _TableService
        End Get
    End Property

    Private ReadOnly Property SheetMappingService As ISheetMappingService
        Get
            Return _SheetMappingService
        End Get
    End Property

    Private ReadOnly Property SheetName As String
        Get
            Return _SheetName
        End Get
    End Property

    ' The forms are kept once made: the factory hands out a new form on each call until one is shown.
    Private _MappingForm As InsightForm(Of SheetMappingUserControl)
    Private _TablePickerForm As InsightForm(Of TablePickerUserControl)
    Private _RenameForm As InsightForm(Of RenameUserControl)

    Private ReadOnly Property MappingForm As InsightForm(Of SheetMappingUserControl)
        Get
            If _MappingForm Is Nothing OrElse _MappingForm.IsDisposed Then _MappingForm = InsightFormFactory.GetFixedInsightForm(Of SheetMappingUserControl)(String.Format("Journal Mappings - {0}", SheetName))
            Return _MappingForm
        End Get
    End Property

    Private ReadOnly Property TablePickerForm As InsightForm(Of TablePickerUserControl)
        Get
            If _TablePickerForm Is Nothing OrElse _TablePickerForm.IsDisposed Then _TablePickerForm = InsightFormFactory.GetFixedInsightForm(Of TablePickerUserControl)("Choose Table")
            Return _TablePickerForm
        End Get
    End Property

    Private ReadOnly Property RenameForm As InsightForm(Of RenameUserControl)
        Get
            If _RenameForm Is Nothing OrElse _RenameForm.IsDisposed Then _RenameForm = InsightFormFactory.GetFixedInsightForm(Of RenameUserControl)("New Journal")
            Return _RenameForm
        End Get
    End Property

    Private Property MappingViewModel As ISheetMappingViewModel
    Private Property MappingView As ISheetMappingView
    Private Property TablePickerViewModel As ITablePickerViewModel
    Private Property RenameViewModel As IRenameViewModel

    Public Sub ShowForm()

        ' The view is the first control hosted on the mapping form, and this method relies on
        ' that.
        MappingView = DirectCast(MappingForm.Controls(0), ISheetMappingView)

        With MappingView
            AddHandler .Close, AddressOf MappingView_CloseView
            AddHandler .ChangeAddress, AddressOf ChangeAddress
            AddHandler .HighlightAddress, AddressOf HighlightAddress
            AddHandler .SelectedMappingChanged, AddressOf SelectedMappingChanged
            AddHandler .Lookup, AddressOf LookupClicked
            AddHandler .AddMapping, AddressOf MappingView_AddMapping
            AddHandler .RemoveMapping, AddressOf MappingView_RemoveMapping
            AddHandler .ValidateMappingName, AddressOf MappingView_ValidateMappingName
            AddHandler .ValidateMappings, AddressOf MappingView_ValidateMappings

            ' The view model is built before InitialiseView so the view binds to the loaded
            ' mappings, and it is kept in a field that every later handler reads and edits.
            MappingViewModel = LoadViewModel()

            .InitialiseView(MappingViewModel)
        End With

        ' The closing handler is attached last, just before showing; it saves the mappings and,
        ' only on success, detaches the handlers attached above.
        AddHandler MappingForm.FormClosing, AddressOf MappingForm_FormClosing
        MappingForm.Show()
    End Sub

    ''' <summary>
    ''' Validates only Table and PivotTable mappings with their data-annotation attributes, then
    ''' replaces the whole Errors list, so mappings fixed since the last run drop out of it.
    ''' </summary>
    Private Sub MappingView_ValidateMappings(sender As Object, e As EventArgs)
        Dim mappingErrors As New List(Of MappingError)
        For Each sheetMapping In MappingViewModel.SheetMappings
            Select Case sheetMapping.MappingType.MappingKind
                Case MappingKind.Table, MappingKind.PivotTable
                    Dim additionalItems As New Dictionary(Of Object, Object) From {
                        {"TableSheetMapping", sheetMapping}
                    }
                    ' TableService is passed as the context's service provider, and the mapping
                    ' itself is also passed under the "TableSheetMapping" key, so attribute code
                    ' can reach both.
                    Dim vc As New ValidationContext(sheetMapping, TableService, additionalItems)
                    Dim results As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)
                    ' The final True also checks every property, not just the required ones; only
                    ' the first failing result is reported for each mapping.
                    If Not Validator.TryValidateObject(sheetMapping, vc, results, True) Then
                        Dim [me] As MappingError = New MappingError With {
                            .MappingName = sheetMapping.Name,
                            .Message = results.FirstOrDefault()?.ErrorMessage,
                            .InvalidColumns = results.FirstOrDefault()?.MemberNames
                        }
                        mappingErrors.Add([me])
                    End If
            End Select
        Next
        MappingViewModel.Errors = mappingErrors
    End Sub

    Private Sub MappingForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            Cursor.Current = Cursors.WaitCursor
            ' The save runs before anything is unhooked; if it throws, the error is shown and the
            ' close is cancelled, leaving the form open and fully wired so the user can retry.
            SheetMappingService.Save(MappingViewModel.SheetMappings, SheetName)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
            e.Cancel = True
        Finally
            Cursor.Current = Cursors.Default
        End Try
        If Not e.Cancel Then
            With MappingView
                RemoveHandler .Close, AddressOf MappingView_CloseView
                RemoveHandler .ChangeAddress, AddressOf ChangeAddress
                RemoveHandler .HighlightAddress, AddressOf HighlightAddress
                RemoveHandler .SelectedMappingChanged, AddressOf SelectedMappingChanged
                RemoveHandler .Lookup, AddressOf LookupClicked
                RemoveHandler .AddMapping, AddressOf MappingView_AddMapping
                RemoveHandler .RemoveMapping, AddressOf MappingView_RemoveMapping
                RemoveHandler .ValidateMappingName, AddressOf MappingView_ValidateMappingName
                RemoveHandler .ValidateMappings, AddressOf MappingView_ValidateMappings

                ' The sheet selection handler is also released here, because it is attached to the
                ' application rather than to the view and would otherwise outlive the form.
                RemoveSheetSelectionHandler()
                .ClosingView()
            End With
            RemoveHandler MappingForm.FormClosing, AddressOf MappingForm_FormClosing
        End If
    End Sub

    ''' <summary>
    ''' The view's close request goes through the form's Close, so the same save-and-unhook path in
    ''' MappingForm_FormClosing runs.
    ''' </summary>
    Private Sub MappingView_CloseView(sender As Object, e As CloseEventArgs)
        MappingForm.Close()
    End Sub

    ''' <summary>
    ''' A name is valid only if it is not blank and no current mapping has it. It shares the
    ''' de-duplication rule with new mappings: if GetUniqueMappingName returns anything other than
    ''' the input, the name is taken. The comparison is case-sensitive, so "Journal" and "journal"
    ''' can both exist.
    ''' </summary>
    Private Sub MappingView_ValidateMappingName(sender As Object, e As SheetMappingRenameEventArgs)

        Dim isValid As Boolean = True
        If String.IsNullOrWhiteSpace(e.NewName) Then
            XDIFMsgBox.ShowMsg("Please enter a name.")
            isValid = False
        End If

        If isValid Then
            isValid = GetUniqueMappingName(e.NewName).Equals(e.NewName)
            If Not isValid Then
                XDIFMsgBox.ShowMsg(String.Format("A mapping with the name '{0}' already exists. Please choose another name.", e.NewName))
            End If
        End If

        e.IsValid = isValid

    End Sub

    ''' <summary>
    ''' RemoveHandler is a no-op when the handler is not attached, so this can be called freely
    ''' before attaching again.
    ''' </summary>
    Private Sub RemoveSheetSelectionHandler()
        RemoveHandler Application.SheetSelectionChange, AddressOf SelectionChanged
    End Sub

    ''' <summary>
    ''' Listening to sheet selection only while a Single mapping is selected keeps range clicks from
    ''' changing table or pivot mappings. Removing first ensures the handler is never attached
    ''' twice.
    ''' </summary>
    Private Sub SelectedMappingChanged(sender As Object, e As SheetMappingEventArgs)
        RemoveSheetSelectionHandler()
        If e.SheetMapping IsNot Nothing AndAlso e.SheetMapping.MappingType.MappingKind = MappingKind.Single Then
            AddHandler Application.SheetSelectionChange, AddressOf SelectionChanged
        End If
    End Sub

    Private Function ShowTablePickerForm(defaultMappingName As String, formTitle As String) As DialogResult
        TablePickerForm.Text = formTitle
        ' An empty sheet raises an exception instead of showing an empty picker; LookupClicked
        ' catches it and shows the message.
        Dim tables = TableService.GetTables()
        If tables.Count = 0 Then
            Throw New InvalidOperationException("No Tables found on the current worksheet")
        End If
        With CType(TablePickerForm.Controls(0), ITablePickerView)
            ' A new view model is built for each showing and kept in the field, because
            ' LookupClicked reads the chosen name and table from it after the dialog closes.
            TablePickerViewModel = New TablePickerViewModel(tables, defaultMappingName)
            .InitialiseView(TablePickerViewModel)
        End With

        ' The picker is shown modally, so the caller resumes only after the user confirms or
        ' cancels.
        Return TablePickerForm.ShowDialog()
    End Function

    Private Function ShowPivotTablePickerForm(mappingname As String, formTitle As String) As DialogResult
        TablePickerForm.Text = formTitle
        ' Same flow as ShowTablePickerForm, but it lists pivot tables and throws when there are
        ' none.
        Dim pivottables = TableService.GetPivotTables()
        If pivottables.Count = 0 Then
            Throw New InvalidOperationException("No Pivot Tables found on the current worksheet")
        End If
        With CType(TablePickerForm.Controls(0), ITablePickerView)
            TablePickerViewModel = New TablePickerViewModel(pivottables, mappingname)
            .InitialiseView(TablePickerViewModel)
        End With

        Return TablePickerForm.ShowDialog()
    End Function

    Private Function ShowRenameForm(defaultMappingName As String, formTitle As String) As DialogResult
        RenameForm.Text = formTitle
        With CType(RenameForm.Controls(0), IDataView(Of IRenameViewModel))
            ' The rename view model starts with the current name and is kept in a field so
            ' LookupClicked can read the edited name once the dialog closes.
            RenameViewModel = New RenameViewModel With {.Name = defaultMappingName}
            .InitialiseView(RenameViewModel)
        End With
        Return RenameForm.ShowDialog()
    End Function

    ''' <summary>
    ''' Sheet.Parent and ActiveSheet.Parent are compared by name, ignoring case, so only selections
    ''' made in the active workbook update the view model; selections elsewhere are ignored.
    ''' </summary>
    Private Sub SelectionChanged(ByVal sh As IWorksheet, ByVal target As IRange)
        If sh.Parent.Name.Equals(Application.ActiveSheet.Parent.Name, StringComparison.OrdinalIgnoreCase) Then
            ' The range is turned into the address form used by RefEdit before it is stored as the
            ' mapping's selection.
            Dim address As String = target.AsRefEditRange().Address
            MappingViewModel.SelectionAddress = address
        End If
    End Sub

    ''' <summary>
    ''' Lookup on a table or pivot table mapping picks its table (and name) from the sheet's
    ''' tables; on any other mapping it asks for a new name.
    ''' </summary>
    Private Sub LookupClicked(sender As Object, e As SheetMappingEventArgs)
        Dim sheetMapping = e.SheetMapping
        If sheetMapping Is Nothing Then Return
        Try
            Dim tableMapping = TryCast(sheetMapping, TableSheetMapping)
            Dim result As DialogResult
            Dim newName As String
            If tableMapping IsNot Nothing Then
                Dim selectedTable As String = Nothing
                Dim picker = DirectCast(TablePickerForm.Controls(0), ITablePickerView)
                ' The lambda records the table the user picks while the picker is open. The same
                ' reused form raises the event, so the handler is removed in Finally to keep it
                ' from piling up across lookups.
                Dim tableChanged As ITablePickerView.SelectedTableChangedEventHandler = Sub(s, args) selectedTable = args.TableName
                AddHandler picker.SelectedTableChanged, tableChanged
                Try
                    If tableMapping.MappingType.MappingKind = MappingKind.PivotTable Then
                        result = ShowPivotTablePickerForm(sheetMapping.Name, "Choose Pivot Table")
                    Else
                        result = ShowTablePickerForm(sheetMapping.Name, "Choose Table")
                    End If
                Finally
                    RemoveHandler picker.SelectedTableChanged, tableChanged
                End Try
                ' The table is set only on OK. The name from the event wins, and the view model's
                ' SelectedTable is used when no change event fired.
                If result = DialogResult.OK Then tableMapping.TableName = If(selectedTable, TablePickerViewModel.SelectedTable)
                newName = TablePickerViewModel.Name
            Else
                result = ShowRenameForm(sheetMapping.Name, "Rename")
                newName = RenameViewModel.Name
            End If
            ' A cancel leaves both the name and, for table mappings, the table unchanged, though
            ' newName was already read.
            If result <> DialogResult.OK Then Return
            ' Renaming goes through the same validation as the view; when the name is taken, the
            ' message is shown and the old name is kept, while a table change already made stands.
            If newName <> sheetMapping.Name Then
                Dim args As New SheetMappingRenameEventArgs(newName)
                MappingView_ValidateMappingName(Me, args)
                If args.IsValid Then sheetMapping.Name = newName
            End If
            MappingView.RefreshView()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Private Function LoadViewModel() As ISheetMappingViewModel
        ' SheetMappings is copied into a List so the add and remove handlers can change it without
        ' touching the service's sequence.
        Return New SheetMappingViewModel(SheetName) With {
            .AllMappingTypes = MappingTypeService.GetAll(),
            .SheetMappings = SheetMappingService.GetSheetMappings(SheetName).ToList()
        }
    End Function

    Private Sub ChangeAddress(sender As Object, e As AddressEventArgs)
        With MappingForm
            ' The form is made fully transparent while the range input box is open so the sheet
            ' behind it can be seen and clicked, then made visible again and refocused.
            .Opacity = 0
            Dim newAddress As IRange = RangeInputBox.RangeInputBox(Application, My.Resources.Messages.Select_A_Range, e.Address, True, "Select_Range_Current_Sheet")
            ' When the input box returns Nothing, as on cancel, e.Address is left as it was, so
            ' the view keeps its previous address.
            If newAddress IsNot Nothing Then
                e.Address = newAddress.Address
            End If
            .Opacity = 100
            .Focus()
        End With
    End Sub

    Private Sub HighlightAddress(sender As Object, e As AddressEventArgs)
        Try
            Dim address As String = e.Address
            If Not String.IsNullOrWhiteSpace(address) Then
                ' Evaluate can return a non-range value for text that is not a range reference, so
                ' only real ranges are selected. COM errors from bad addresses are caught, and the
                ' highlight then does nothing.
                Dim r As Object = Me._Application.Evaluate(address)
                If TypeOf r Is IRange Then
                    DirectCast(r, IRange).Select()
                End If
            End If
        Catch comex As COMException
        End Try
    End Sub

    Private Sub MappingView_AddMapping(sender As Object, e As AddSheetMappingEventArgs)
        Try
            Dim initialMappingName = e.MappingType.DisplayName
            ' New mappings take the type's display name, de-duplicated: adding a second "Journal"
            ' gives "Journal (1)".
            Dim uniqueMappingName = GetUniqueMappingName(initialMappingName)
            Dim sheetMapping As SheetMapping = Nothing

            Select Case e.MappingType.MappingKind
                Case MappingKind.Table
                    ' A new table mapping starts on the sheet's first table, or Nothing when the
                    ' sheet has none; pivot mappings do the same with pivot tables.
                    sheetMapping = New TableSheetMapping(TableService.GetTables().FirstOrDefault(), e.MappingType)
                Case MappingKind.PivotTable
                    sheetMapping = New TableSheetMapping(TableService.GetPivotTables().FirstOrDefault(), e.MappingType)
                Case Else
                    sheetMapping = New SheetMapping(e.MappingType)
            End Select
            sheetMapping.Name = uniqueMappingName

            If sheetMapping IsNot Nothing Then

                If e.ParentSheetMapping IsNot Nothing Then
                    ' ParentId links the new mapping under its parent. SheetMappingTreeView nests
                    ' nodes by this Id, and top-level mappings keep the empty Guid.
                    sheetMapping.ParentId = e.ParentSheetMapping.Id
                End If

                sheetMapping.SheetName = SheetName
                ' Order comes from the view's insert index, and the tree sorts siblings by it.
                sheetMapping.Order = e.Index
                MappingViewModel.SheetMappings.Add(sheetMapping)
                ' The new mapping is selected before RefreshView so the refreshed view shows it as
                ' current.
                MappingViewModel.SelectedSheetMapping = sheetMapping

                MappingView.RefreshView()
            End If
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Private Sub MappingView_RemoveMapping(sender As Object, e As SheetMappingEventArgs)
        Dim sheetMappingToRemove = e.SheetMapping
        ' Only the given mapping is taken out of the list; any mapping whose ParentId points to it
        ' stays in the list.
        MappingViewModel.SheetMappings.Remove(sheetMappingToRemove)
        MappingView.RefreshView()
    End Sub

    ''' <summary>
    ''' Tries the base name, then "name (1)", "name (2)" and so on until one is free. With "Journal"
    ''' and "Journal (1)" present, "Journal" and "Journal (1)" are both taken, so "Journal (2)" is
    ''' returned. The names are read once, before the loop.
    ''' </summary>
    Private Function GetUniqueMappingName(defaultMappingName As String) As String
        Dim count = 1
        Dim uniqueName As String = defaultMappingName
        Dim existingNames = GetMappingNames()
        Do While existingNames.Contains(uniqueName)
            uniqueName = String.Format("{0} ({1})", defaultMappingName, count)
            count += 1
        Loop
        Return uniqueName
    End Function

    Private Function GetMappingNames() As IEnumerable(Of String)
        ' The names are read lazily from the view model's current list each time they are
        ' enumerated.
        Return MappingViewModel.SheetMappings.Select(Function(sheetMapping) sheetMapping.Name)
    End Function
End Class

#Region "SheetMappingTreeView"

''' <summary>
''' A TreeView that builds its nodes from a flat list of mappings linked by ParentId and marks each
''' node by mapping kind. When the list is empty it shows a centered label instead.
''' </summary>
Public NotInheritable Class SheetMappingTreeView
    Inherits TreeView

    Private Const EMPTY_LABEL_KEY As String = "EmptyLabel"
    Private _datasource As IList(Of SheetMapping)
    Private _EmptyLabel As Label

    Public Sub New()

        ' Keeps the selected node highlighted when focus moves to other controls on the form.
        HideSelection = False

        ImageList = New ImageList()
        ImageList.Images.Add("folder", My.Resources.Resources.Folder_96)
        ImageList.Images.Add("single", My.Resources.Resources.Document_96)
        ImageList.Images.Add("table", My.Resources.Resources.TableWithBorder_96)
        ImageList.Images.Add("pivot", My.Resources.Resources.Pivot_96)
        ImageList.Images.Add("error", My.Resources.Resources.Error_96)

        ItemHeight += 1 ' Make the tree just a little more spread out

        ' Nodes with no image of their own fall back to the folder image, both when plain and when
        ' selected.
        ImageKey = "folder"
        SelectedImageKey = ImageKey

        _EmptyLabel = New Label() With {
            .Text = "No Worksheet Mappings",
            .AutoSize = True,
            .Name = EMPTY_LABEL_KEY
        }

        ' Double buffering cuts flicker while the tree rebuilds and the empty label is moved.
        SetStyle(ControlStyles.DoubleBuffer, True)
    End Sub

    Public Property DataSource As IList(Of SheetMapping)
        Get
            Return _datasource
        End Get
        Set(value As IList(Of SheetMapping))
            _datasource = value
            ' Only an IBindingList raises ListChanged, so with any other list the tree updates
            ' only when BuildTree is called again.
            If TypeOf _datasource Is System.ComponentModel.IBindingList Then
                AddHandler DirectCast(_datasource, System.ComponentModel.IBindingList).ListChanged, AddressOf ListChanged
            End If
        End Set
    End Property

    Private ReadOnly Property EmptyLabel As Label
        Get
            Return _EmptyLabel
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        ' The ListChanged handler is detached at disposal so the list no longer calls into a
        ' disposed tree.
        If TypeOf _datasource Is System.ComponentModel.IBindingList Then
            RemoveHandler CType(CType(_datasource, System.ComponentModel.IBindingList), System.ComponentModel.IBindingList).ListChanged, AddressOf ListChanged
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds all nodes from the list, starting with mappings whose ParentId is the empty Guid,
    ''' then expands everything and selects the first root. For example, B (Order 0) and A (Order 1)
    ''' at the top level with C under A give roots B, A and C nested in A.
    ''' </summary>
    Public Sub BuildTree()
        SuspendLayout()

        If _datasource IsNot Nothing Then
            Nodes.Clear()
            BuildTree(Nothing, Guid.Empty)

            ExpandAll()
            If Me.Nodes.Count > 0 Then
                SelectedNode = Nodes(0)
            End If
        End If

        ResumeLayout()

        ' The empty label is updated after ResumeLayout so it is placed using the tree's final
        ' size.
        DrawEmptyLabel()
    End Sub

    Private Sub BuildTree(parentNode As TreeNode, parentId As Guid)

        ' Siblings are ordered by Order. Each level scans the whole list, and a mapping whose
        ' ParentId matches no mapping's Id is never reached from the roots and gets no node.
        Dim sheetMappings = _datasource.Where(Function(i) i.ParentId = parentId).OrderBy(Function(sm) sm.Order)

        For Each sheetMapping In sheetMappings
            Dim moduleNode = CreateSheetMappingTreeNode(sheetMapping)
            If parentNode Is Nothing Then
                Nodes.Add(moduleNode)
            Else
                parentNode.Nodes.Add(moduleNode)
            End If
            BuildTree(moduleNode, sheetMapping.Id)
        Next

    End Sub

    ''' <summary>
    ''' Applies single list changes to the nodes without a full rebuild. It handles added and
    ''' deleted items, and any other change type, such as a reset or an item change, throws
    ''' NotSupportedException.
    ''' </summary>
    Private Sub ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        Select Case e.ListChangedType
            Case System.ComponentModel.ListChangedType.ItemAdded
                ' NewIndex gives the added item's position in the list; the node is placed by
                ' ParentId, not by that index.
                Dim addedSheetMapping As SheetMapping = DataSource(e.NewIndex)
                Dim sheetMappingNode As TreeNode = CreateSheetMappingTreeNode(addedSheetMapping)
                If addedSheetMapping.ParentId = Guid.Empty Then
                    Nodes.Add(sheetMappingNode)
                Else
                    FindNode(addedSheetMapping.ParentId, Nodes).Nodes.Add(sheetMappingNode)
                End If
                ' A new node under a collapsed parent is not visible, so the parent is expanded
                ' before the node is selected.
                If Not sheetMappingNode.IsVisible AndAlso sheetMappingNode.Parent IsNot Nothing Then
                    sheetMappingNode.Parent.Expand()
                End If
                SelectedNode = sheetMappingNode
                DrawEmptyLabel()
            Case System.ComponentModel.ListChangedType.ItemDeleted
                ' After a delete the list no longer holds the removed item, so the Ids still in
                ' the list are compared with the node tags; any node whose mapping is gone, at any
                ' depth, is removed.
                Dim sheetMappingIds = DataSource.Select(Function(sm) sm.Id).ToArray()
                Dim removedSheetMappings = FindNodesExcept(sheetMappingIds, Nodes)
                For Each sm In removedSheetMappings
                    Nodes.Remove(sm)
                Next
                DrawEmptyLabel()
            Case Else
                Throw New NotSupportedException(String.Format("ListChangedType '{0}' not supported.", e.ListChangedType))
        End Select
    End Sub

    Private Function CreateSheetMappingTreeNode(sm As SheetMapping) As TreeNode
        ' The node's Tag holds the mapping, which FindNode and FindNodesExcept use for Id lookups.
        ' Name is the mapping type's name, so it is not unique among nodes.
        Dim node As New TreeNode() With {
            .Tag = sm,
            .Name = sm.MappingType.Name,
            .Text = sm.ToString()
        }
        Select Case sm.MappingType.MappingKind
            Case MappingKind.Single
                node.ImageKey = "single"
            Case MappingKind.Table
                node.ImageKey = "table"
            Case MappingKind.PivotTable
                node.ImageKey = "pivot"
            Case Else
                node.ImageKey = "folder"
        End Select
        ' The selected image matches the normal one so a node's icon does not change when it is
        ' clicked.
        node.SelectedImageKey = node.ImageKey
        Return node
    End Function

    ''' <summary>
    ''' Walks the tree depth first and collects every tagged node whose mapping Id is not in the
    ''' given set, including nodes below ones already collected.
    ''' </summary>
    Private Function FindNodesExcept(sheetMappingIds As IEnumerable(Of Guid), nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        Dim nodesFound As New List(Of TreeNode)
        For Each nd In nodes
            If nd.Tag IsNot Nothing AndAlso Not sheetMappingIds.Contains(CType(nd.Tag, SheetMapping).Id) Then
                nodesFound.Add(nd)
            End If
            nodesFound.AddRange(FindNodesExcept(sheetMappingIds, nd.nodes))
        Next
        Return nodesFound
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first node whose mapping has the Id, or Nothing when
    ''' none does.
    ''' </summary>
    Private Function FindNode(id As Guid, nodeCollection As TreeNodeCollection) As TreeNode
        Dim foundNode As TreeNode = Nothing
        For Each nd As TreeNode In nodeCollection
            If nd.Tag IsNot Nothing AndAlso DirectCast(nd.Tag, SheetMapping).Id = id Then
                foundNode = nd
                Exit For
            End If
            If nd.Nodes.Count > 0 Then
                foundNode = FindNode(id, nd.Nodes)
                If foundNode IsNot Nothing Then
                    Exit For
                End If
            End If
        Next
        Return foundNode
    End Function

    Private Sub ListChangedMenu(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
    End Sub

    Private Sub DrawEmptyLabel()
        ' The label is centered within the tree's client size and added only once, found by its
        ' key; it is removed as soon as the list has any item.
        If DataSource.Count = 0 Then
            EmptyLabel.Location = New Point(Me.Width / 2 - EmptyLabel.Width / 2, Me.Height / 2 - EmptyLabel.Height / 2)
            If Not Controls.ContainsKey(EMPTY_LABEL_KEY) Then
                Controls.Add(EmptyLabel)
            End If
        Else
            If Controls.ContainsKey(EMPTY_LABEL_KEY) Then
                Controls.Remove(EmptyLabel)
            End If
        End If
    End Sub

End Class

#End Region
