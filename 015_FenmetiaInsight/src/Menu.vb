' Builds and maintains the add-in's entries on Excel's Cell, table and PivotTable right-click
' command bars and, when allowed by version and settings, a top-level popup on the worksheet menu
' bar. BuildRightClickMenu drives the context menus: it caches the matching command bars in a
' shared lookup, strips captions added earlier, inspects the defined name under the active cell to
' add an object-specific submenu, and then adds drill-down or compare entries for one- or two-cell
' selections. Every add or remove helper finds its bars through that lookup, so it must be filled
' first. Buttons are first described as MenuCommandBarButton values and then copied onto new
' temporary controls, where OnAction names the macro Excel runs on click. The worksheet menu bar
' is built separately by the two Build2003 methods, one from fixed commands and one from the
' configured menu items.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Configuration
Imports System.Linq.Enumerable
Imports Fenmetia.Insight.ExcelDnaCOMProvider
Imports ExcelDna.Integration

Namespace Fenmetia.Insight
Public Class Menu

    ''' <summary>
    ''' Names of Excel's built-in context command bars; InitialiseCommandBarLookup matches them
    ''' against CommandBar.Name, so they must equal Excel's names exactly.
    ''' </summary>
    Const DefaultCommandBarName As String = "Cell"
    Const TableCommandBarName As String = "List Range Popup"
    Const PivotTableCommandBarName As String = "PivotTable Context Menu"

#Region "Menu/MenuItem Caption Resource Names"
    ''' <summary>
    ''' These two captions are fixed strings, while the rest come from resources. Every caption here
    ''' also serves as a removal key, because RemoveExistingSubmenuItems deletes controls whose
    ''' caption equals one of these values; a caption changed in one place but not the other would
    ''' leave earlier items on the bar.
    ''' </summary>
    Const ResetPivotMenuName As String = "Reset Table..."
    Const ChangeSizeMenuName As String = "Resize..."
    ''' <summary>
    ''' Resolved once, when the class is first used. The list and table menu names are passed
    ''' through String.Format with the product name before they are shown or matched (see
    ''' GetMenuName and RemoveExistingSubmenuItems).
    ''' </summary>
    Private Shared ReadOnly DrillDownMenuName As String = ResourceHelper.GetString("Menu", "DrillDownMenuName")
    Private Shared ReadOnly CompareMenuName As String = ResourceHelper.GetString("Menu", "CompareMenuName")
    Private Shared ReadOnly EditListMenuName As String = ResourceHelper.GetString("Menu", "EditListMenuName")
    Private Shared ReadOnly EditListOptionsMenuName As String = ResourceHelper.GetString("Menu", "EditListOptionsMenuName")
    ''' <summary>
    ''' The ellipsis is added here so the same value is used both when the column-chooser button is
    ''' added and when it is removed by caption.
    ''' </summary>
    Private Shared ReadOnly EditListColumnsMenuName As String = ResourceHelper.GetString("InsightStrings", "Choose_Columns") & "..."
    Private Shared ReadOnly InsertMenuName As String = ResourceHelper.GetString("Menu", "InsertMenuName")
    Private Shared ReadOnly EditTableMenuName As String = ResourceHelper.GetString("Menu", "EditTableMenuName")
    Private Shared ReadOnly RemoveListMenuName As String = ResourceHelper.GetString("Menu", "RemoveListMenuName")
    Private Shared ReadOnly RemoveTableMenuName As String = ResourceHelper.GetString("Menu", "RemoveTableMenuName")
    Private Shared ReadOnly RefreshListMenuName As String = ResourceHelper.GetString("Menu", "RefreshListMenuName")
    Private Shared ReadOnly ResetListMenuName As String = ResourceHelper.GetString("Menu", "ResetListMenuName")
    Private Shared ReadOnly RefreshTableMenuName As String = ResourceHelper.GetString("Menu", "RefreshTableMenuName")
    Private Shared ReadOnly EditPivotTableMenuName As String = ResourceHelper.GetString("Menu", "EditPivotTableMenuName")
    Private Shared ReadOnly RemovePivotTableMenuName As String = ResourceHelper.GetString("Menu", "RemovePivotTableMenuName")
    Private Shared ReadOnly RefreshPivotTableMenuName As String = ResourceHelper.GetString("Menu", "RefreshPivotTableMenuName")
    Private Shared ReadOnly TableMenuName As String = ResourceHelper.GetString("Menu", "TableMenuName")
    Private Shared ReadOnly ListMenuName As String = ResourceHelper.GetString("Menu", "ListMenuName")
    Private Shared ReadOnly SubMenuName As String = ResourceHelper.GetString("Menu", "SubMenuName")
    Private Shared ReadOnly SelectDropdownItemMenuItem As String = ResourceHelper.GetString("Menu", "SelectDropdownItemMenuItem")
    Private Shared ReadOnly InvalidObjectMenuItem As String = ResourceHelper.GetString("Menu", "InvalidObjectMenuItem")
#End Region

#Region "Properties"
    ''' <summary>
    ''' Read from appSettings on every access. A missing or unparsable value leaves result at False,
    ''' so the worksheet menu is forced on later Excel versions only when the setting parses as
    ''' True.
    ''' </summary>
    Private Shared ReadOnly Property ForceShowMenu() As Boolean
        Get
            Dim result As Boolean
            Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings("ForceShowMenu"), result)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Raw ProductName setting, used by Build2003BeforeActivateMenu as the name of the menu to
    ''' delete; captions and tags elsewhere use AppSettingsHelpers.ProductName.
    ''' </summary>
    Private Shared ReadOnly Property ProductName() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("ProductName")
        End Get
    End Property
#End Region

#Region "CommandBarLookup"
    ''' <summary>
    ''' Shared cache of the right-click command bars, grouped by name. The lookup allows several
    ''' bars per name, and callers loop over all of them. It is rebuilt at the start of
    ''' BuildRightClickMenu and is Nothing until then, so GetCommandBars and every helper built on
    ''' it work only after that call.
    ''' </summary>
    Private Shared Property CommandBarLookup As ILookup(Of String, ICommandBar)

    ''' <summary>
    ''' Replaces the cached lookup with clones of the Cell, List Range Popup and PivotTable Context
    ''' Menu bars found in the given application.
    ''' </summary>
    Private Shared Sub InitialiseCommandBarLookup(ByVal application As IApplication)
        Dim rightClickCommandBars = {
         DefaultCommandBarName,
         TableCommandBarName,
         PivotTableCommandBarName
        }
        ' Find command bars from Excel for each menu type.
        Dim commandBars = GetCommandBarsFromExcel(application, rightClickCommandBars).ToLookup(Function(cb) cb.Name)
        CommandBarLookup = commandBars
    End Sub

    ''' <summary>
    ''' An ILookup returns an empty sequence for an unknown key instead of throwing, so a missing
    ''' bar is only logged here and callers loop zero times. Turning the result into an array lets
    ''' the count check and the caller's loop share one enumeration.
    ''' </summary>
    Private Shared Function GetCommandBars(ByVal name As String) As IEnumerable(Of ICommandBar)
        Dim commandBars As ICommandBar() = CommandBarLookup(name).ToArray()

        If commandBars.Count = 0 Then
            Trace.WriteLine(String.Format("Command bar '{0}' not found.", name), "Error")
        End If

        Return commandBars
    End Function
#End Region

    ''' <summary>
    ''' Maps an object type to the list or table menu caption and fills the caption's placeholder
    ''' with the product name. Types not listed, such as DataValidation or Undefined, leave menuName
    ''' empty, and formatting an empty string gives an empty caption.
    ''' </summary>
    Private Shared Function GetMenuName(ByVal objectType As XDIFObjectType) As String
        Dim menuName = ""

        Select Case objectType
            Case XDIFObjectType.Datadump
                menuName = ListMenuName
            Case XDIFObjectType.Hierarchy, XDIFObjectType.ValidationList
                menuName = ListMenuName
            Case XDIFObjectType.List, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList
                menuName = ListMenuName
            Case XDIFObjectType.CrossTab, XDIFObjectType.Table
                menuName = TableMenuName
            Case XDIFObjectType.CustomList, XDIFObjectType.PivotTable
                menuName = TableMenuName
            Case XDIFObjectType.CustomTable, XDIFObjectType.FlattenedPivotTable
                menuName = TableMenuName
        End Select

        menuName = String.Format(menuName, AppSettingsHelpers.ProductName)

        Return menuName
    End Function

#Region "Right click menu Actions"


    ''' <summary>
    '''     Builds the submenu commandbuttons for the right click menu.
    ''' </summary>
    Friend Shared Sub BuildRightClickMenu()

        Using app As New Insight.ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application)
            ' The lookup has to be filled before RemoveExistingSubmenuItems and every Add helper,
            ' because they all find bars through it. Removing first clears captions left by an
            ' earlier right-click, so each caption appears once after the new ones are added.
            InitialiseCommandBarLookup(app)
            RemoveExistingSubmenuItems(app)

            ' All lookups use a clone of the active cell, which is disposed with this block,
            ' including on the early Exit Sub below.
            Using activeCell = app.ActiveCell.Clone()
                ' The defined name covering the active cell identifies the add-in object. When
                ' there is none, no NameManager is created and only the validation and drill-down
                ' checks below apply.
                Dim destinationDefinedName = DestinationRangeHelpers.GetDestinationRangeName(activeCell)
                Dim rangeNameManager As NameManager = Nothing
                If destinationDefinedName IsNot Nothing Then rangeNameManager = New NameManager(destinationDefinedName)

                ' Object menus are skipped while the diagnostics form or the please-wait window is
                ' open, and control falls through to the data-validation check instead.
                If rangeNameManager IsNot Nothing AndAlso Not WindowsHelpers.IsSmartViewWindowOpen({GetType(InsightForm(Of DiagnosticsExplorer)), GetType(PleaseWait)}) Then
                    Dim objectType As XDIFObjectType = rangeNameManager.GetObjectType()
                    ' Undefined means the name resolves to no known object type. The manager is
                    ' disposed here because Exit Sub bypasses the later dispose, and no drill-down
                    ' or compare entries are added on this path.
                    If objectType = XDIFObjectType.Undefined Then
                        'Must be a folder.
                        Trace.WriteLine(String.Format("Unable to build right click menu for {0}", activeCell.Address()), "Error")
                        rangeNameManager.Dispose()
                        Exit Sub
                    End If

                    ' A Nothing source object means the name exists but its object could not be
                    ' loaded. That case gets the invalid-object submenu instead of the normal
                    ' actions.
                    Dim sourceObject As XDIFObjectBase = rangeNameManager.GetSourceObject()

                    If sourceObject IsNot Nothing Then
                        Dim menuName As String = GetMenuName(objectType)

                        ' The object submenu goes on the Cell and List Range Popup bars before the
                        ' Add*SubmenuItems helpers run, because those helpers find it by this same
                        ' caption. Pivot-style types also add a PivotTable Context Menu submenu in
                        ' AddPivotTableSubmenuItems.
                        AddSubMenu(app, DefaultCommandBarName, menuName)
                        AddSubMenu(app, TableCommandBarName, menuName)

                        Select Case objectType
                            ' DataValidation adds no buttons to the submenus created just above.
                            Case XDIFObjectType.DataValidation
                                ' Do nothing.
                            Case XDIFObjectType.List, XDIFObjectType.Datadump, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList
                                AddListSubmenuItems(app, sourceObject, menuName)
                            Case XDIFObjectType.Hierarchy, XDIFObjectType.ValidationList
                                AddValidationSubmenuItems(app, sourceObject, menuName)
                            Case XDIFObjectType.CrossTab, XDIFObjectType.Table
                                AddTableSubmenuItems(app, menuName)
                            Case XDIFObjectType.CustomTable, XDIFObjectType.CustomList, XDIFObjectType.PivotTable, XDIFObjectType.FlattenedPivotTable
                                AddPivotTableSubmenuItems(app, sourceObject, menuName)
                            ' Any other type ends the build with NotSupportedException before the
                            ' selection-based drill-down and compare entries are added.
                            Case Else
                                Throw New System.NotSupportedException("Object Type '" & objectType.ToString() & "' is not supported.")
                        End Select
                    Else
                        AddInvalidObjectMenu(app, objectType)
                    End If

                ElseIf DataValidationHelper.GetValidationSource(activeCell) IsNot Nothing Then
                    ' A cell that has a validation source but no usable object menu gets a single
                    ' top-level remove button on both bars, with no submenu.
                    AddToContextMenu("DeleteCommandBarControl", RemoveListMenuName, "XDIFContextMenuDeleteObject", 214, DefaultCommandBarName, app)
                    AddToContextMenu("DeleteCommandBarControl", RemoveListMenuName, "XDIFContextMenuDeleteObject", 214, TableCommandBarName, app)
                End If

                ' Disposal here covers every path that did not exit early.
                If rangeNameManager IsNot Nothing Then rangeNameManager.Dispose()

                ' TryCast gives Nothing for any selection that is not a range, and then no
                ' drill-down or compare entry is built.
                Dim selectedRange As IRange = TryCast(app.Selection, IRange)
                If selectedRange IsNot Nothing Then
                    ' A single cell drills down from the active cell's formula. Exactly two cells
                    ' compare their formulas, taken in the order FormulaStrings returns them.
                    ' Larger selections get neither entry.
                    If selectedRange.Cells.Count = 1 Then
                        AddDrilldown(activeCell.Formula.ToString(), app)
                    ElseIf selectedRange.Cells.Count = 2 Then
                        Dim cellFormulaStrings = selectedRange.FormulaStrings
                        AddCompare(cellFormulaStrings.First(), cellFormulaStrings.Skip(1).First(), app)
                    End If
                End If

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the fallback menu for an object whose name exists but whose source could not be
    ''' loaded. The normal caption goes on all three context bars, and one button is added whose
    ''' caption has the word list or table filled in. Types outside both groups raise
    ''' NotSupportedException after the submenus have already been added.
    ''' </summary>
    Private Shared Sub AddInvalidObjectMenu(app As Application, objectType As XDIFObjectType)
        Dim menuName As String = GetMenuName(objectType)
        AddSubMenu(app, DefaultCommandBarName, menuName)
        AddSubMenu(app, TableCommandBarName, menuName)
        AddSubMenu(app, PivotTableCommandBarName, menuName)
        Select Case objectType
            Case XDIFObjectType.List, XDIFObjectType.Datadump, XDIFObjectType.Hierarchy, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList, XDIFObjectType.ValidationList
                AddInvalidObjectSubMenuItems(app, "list", menuName)
            Case XDIFObjectType.CrossTab, XDIFObjectType.CustomTable, XDIFObjectType.CustomList, XDIFObjectType.Table, XDIFObjectType.PivotTable, XDIFObjectType.FlattenedPivotTable
                AddInvalidObjectSubMenuItems(app, "table", menuName)
            Case Else
                Throw New System.NotSupportedException("Object Type '" & objectType.ToString() & "' is not supported.")
        End Select
    End Sub


    ''' <summary>
    '''     Builds the product menu on the worksheet menu bar for Excel 2003 or Excel 2007 non-COM add-ins.
    ''' </summary>
    Friend Shared Sub Build2003BeforeActivateMenu()


        ' Exits for version 12 and above unless ForceShowMenu is True.
        If ExcelHelpers.GetExcelVersion(ExcelProviders.Application) >= 12 And Not ForceShowMenu Then
            Exit Sub
        End If

        Dim result As Object = Nothing
        ' Any existing menu with the configured product name is deleted through the C API first,
        ' so repeated calls do not stack duplicates. TryExcel reports failure through its return
        ' value instead of throwing, and that value is ignored here.
        XlCall.TryExcel(XlCall.xlfDeleteMenu, result, 1, ProductName)
        Dim menuBar = ExcelProviders.Application.CommandBars("Worksheet Menu Bar")
        ' The popup is inserted before position Count - 2, which leaves the last three existing
        ' controls after it. For example, with ten controls it becomes the eighth and the old
        ' eighth to tenth follow it. The final True makes it temporary, so Excel does not keep it
        ' between sessions.
        Dim toolsMenu = menuBar.Controls.Add(MsoControlType.msoControlPopup, , , menuBar.Controls.Count - 2, True)
        ' The leading ampersand makes the first letter the menu's keyboard accelerator. The Tag
        ' holds the plain product name so Build2003AfterActivateMenu can find this popup again.
        toolsMenu.Caption = "&" & AppSettingsHelpers.ProductName
        toolsMenu.Tag = AppSettingsHelpers.ProductName
        ' Passing -1 for before appends the items in the order written, and only Configure starts
        ' a new group.
        InsertCommandBarControl(toolsMenu, MsoControlType.msoControlButton, "Activate", "Activate_Command", False, -1)
        InsertCommandBarControl(toolsMenu, MsoControlType.msoControlButton, "Configure...", "Configure_Command", True, -1)
        InsertCommandBarControl(toolsMenu, MsoControlType.msoControlButton, "User Configuration...", "ConfigureUser_Command", False, -1)
        InsertCommandBarControl(toolsMenu, MsoControlType.msoControlButton, "About...", "About_Command", False, -1)
    End Sub

    ''' <summary>
    '''     Builds the product menu on the worksheet menu bar for Excel 2003 or Excel 2007 non-COM add-ins.
    ''' </summary>
    <ExcelFunction(IsHidden:=True, IsMacroType:=True)>
    Public Shared Function Build2003AfterActivateMenu() As Object

        ' Exposed to Excel as a hidden macro-type function so it can be run by name, and it
        ' returns Nothing on every path. Like the before-activate build, it does nothing on
        ' version 12 and above unless ForceShowMenu is True.
        If ExcelHelpers.GetExcelVersion(ExcelProviders.Application) >= 12 And Not ForceShowMenu Then
            Return Nothing
        End If

        Dim selectCellMenu = ExcelProviders.Application.CommandBars("Worksheet Menu Bar")

        ' Find & remove or enterprise menu from previous activation.
        For controlIndex As Integer = 1 To selectCellMenu.Controls.Count

            ' Deletes the first control tagged with the product name. Exit For stops the loop
            ' right after the delete, so the shrinking Controls collection is never indexed past
            ' its new end, and at most one tagged control is removed per call.
            If selectCellMenu.Controls(controlIndex).Tag = AppSettingsHelpers.ProductName Then
                selectCellMenu.Controls(controlIndex).Delete()
                Exit For
            End If
        Next

        ' Add Enterprise menu to menu bar.
        Dim toolsMenu = selectCellMenu.Controls.Add(MsoControlType.msoControlPopup, , , selectCellMenu.Controls.Count - 2, True)
        toolsMenu.Caption = "&" & AppSettingsHelpers.ProductName
        toolsMenu.Tag = AppSettingsHelpers.ProductName

        ' Add Menu Actions to Enterprise menu.
        Dim showGroup As Boolean = False

        ' Walks the configured items in order. showGroup holds a pending separator: a GroupBreak
        ' sets it, the next inserted control gets BeginGroup, and it is then reset. For example,
        ' Command A, GroupBreak, Command B gives A, then B with a separator above it.
        For Each menuAction In Configuration.ConfigurationManager.Instance.MenuItemInfos

            ' Items tied to a feature are skipped when that feature is not visible. Items with no
            ' feature name are always shown.
            If Not String.IsNullOrEmpty(menuAction.FeatureName) AndAlso Not FeatureManager.IsFeatureVisible(menuAction.FeatureName) Then 'Feature Not visible
                Continue For
            End If

            ' Blank names and commands fall back to the caption Menu Item and the macro
            ' NotAvailable, so a control is still created.
            Dim menuCaption As String = menuAction.Name
            If menuAction.Name = "" Then menuCaption = "Menu Item"

            Select Case menuAction.ItemType
                Case MenuItemType.Command
                    Dim menuCommand = menuAction.Command
                    If menuAction.Command = "" Then menuCommand = "NotAvailable"

                    InsertCommandBarControl(toolsMenu, MsoControlType.msoControlButton, menuCaption, menuCommand, showGroup, menuAction.Before, menuAction.FaceId)
                    showGroup = False
                Case MenuItemType.GroupBreak
                    showGroup = True
                Case MenuItemType.SubMenu
                    ' A popup gets no OnAction, and its children come from MenuItems. Only Command
                    ' and GroupBreak children are handled, so submenus nest one level deep and
                    ' other child types are ignored.
                    Dim newMenu As ICommandBarControl = InsertCommandBarControl(toolsMenu, MsoControlType.msoControlPopup, menuCaption, "", showGroup, menuAction.Before)
                    showGroup = False

                    ' showGroup is shared with the outer loop, so a GroupBreak at the end of a
                    ' submenu puts its separator above the next top-level item.
                    For Each subMenuAction As MenuItemInfo In menuAction.MenuItems

                        If Not String.IsNullOrEmpty(subMenuAction.FeatureName) AndAlso Not FeatureManager.IsFeatureVisible(subMenuAction.FeatureName) Then 'Feature Not visible
                            Continue For
                        End If

                        Select Case subMenuAction.ItemType
                            Case MenuItemType.Command
                                Dim subMenuCaption As String = subMenuAction.Name
                                If subMenuAction.Name = "" Then subMenuCaption = "Menu Item"

                                Dim subMenuCommand = subMenuAction.Command
                                If subMenuAction.Command = "" Then subMenuCommand = "NotAvailable"

                                InsertCommandBarControl(newMenu, MsoControlType.msoControlButton, subMenuCaption, subMenuCommand, showGroup, subMenuAction.Before, subMenuAction.FaceId)
                                showGroup = False
                            Case MenuItemType.GroupBreak ' Shows group break in subMenu with previous command.
                                showGroup = True
                        End Select
                    Next
            End Select
        Next

        Return Nothing

    End Function

    ''' <summary>
    '''     Clean up the menu items in various command bars to remove any of our custom menu items
    '''     that were previously added by a crash in a previous workbook. This is so that the 
    '''     caption etc can be updated and we are left with only one dataobject specific
    '''     menu item.
    ''' </summary>
    Private Shared Sub RemoveExistingSubmenuItems(ByVal app As IApplication)

        ' The list and table captions are formatted exactly as GetMenuName formats them, because
        ' removal matches the full caption text.
        Dim formattedListMenuName = String.Format(ListMenuName, AppSettingsHelpers.ProductName)
        Dim formattedTableMenuName = String.Format(TableMenuName, AppSettingsHelpers.ProductName)

        ' These captions are removed from both the Cell and List Range Popup bars. Only top-level
        ' controls are matched, and deleting a submenu takes its buttons with it. Repeated entries
        ' have no effect, because the set is used only for membership tests.
        Dim names = {SelectDropdownItemMenuItem,
            DrillDownMenuName,
            CompareMenuName,
            EditListMenuName,
            EditListOptionsMenuName,
            EditListColumnsMenuName,
            EditTableMenuName,
            InsertMenuName,
            InsertMenuName,
            RemoveListMenuName,
            RemoveTableMenuName,
            SelectDropdownItemMenuItem,
            SubMenuName,
            formattedListMenuName,
            formattedTableMenuName,
            ChangeSizeMenuName,
            InvalidObjectMenuItem}

        RemoveFromContextMenu(names, DefaultCommandBarName, app)
        RemoveFromContextMenu(names, TableCommandBarName, app)

        ' A second pass over the List Range Popup bar. Captions already removed by the first pass
        ' simply match nothing.
        RemoveFromContextMenu({
            DrillDownMenuName,
            CompareMenuName,
            EditTableMenuName,
            RemoveTableMenuName,
            EditListMenuName,
            EditListOptionsMenuName,
            EditListColumnsMenuName,
            RemoveListMenuName,
            SubMenuName,
            formattedListMenuName,
            TableMenuName,
            InvalidObjectMenuItem},
            TableCommandBarName, app)

        ' Clears the PivotTable Context Menu bar of the captions that the pivot and invalid-object
        ' paths add to it.
        RemoveFromContextMenu({
            EditListColumnsMenuName,
            EditPivotTableMenuName,
            RemovePivotTableMenuName,
            SubMenuName,
            formattedListMenuName,
            formattedTableMenuName,
            InvalidObjectMenuItem},
            PivotTableCommandBarName, app)

    End Sub

    Private Shared Sub AddInvalidObjectSubMenuItems(ByVal application As IApplication, ByVal objectType As String, ByVal menuName As String)
        ' The caption is the invalid-object resource with its placeholder replaced by list or
        ' table. One button value is reused for all three bars, since AddToSubMenu only reads it.
        Dim button = New MenuCommandBarButton With {
            .Caption = String.Format(InvalidObjectMenuItem, objectType),
            .OnAction = "ListAndTableManager_Command",
            .FaceId = 463,
            .Enabled = True
        }

        AddToSubMenu(menuName, DefaultCommandBarName, {button})
        AddToSubMenu(menuName, TableCommandBarName, {button})
        AddToSubMenu(menuName, PivotTableCommandBarName, {button})
    End Sub

    ''' <summary>
    ''' Order on the list submenu is edit, remove, refresh, reset, an optional column chooser, then
    ''' options. lowerGroup makes sure exactly one separator comes before the lower group: when the
    ''' column chooser is present it starts the group and options does not; otherwise options starts
    ''' it.
    ''' </summary>
    Private Shared Sub AddListSubmenuItems(ByVal application As IApplication, ByVal sourceObject As XDIFObjectBase, ByVal menuName As String)
        Dim menuCommandBarButtons = New List(Of MenuCommandBarButton)

        Dim editButton = New MenuCommandBarButton With {
            .Tag = "EditCommandBarControl",
            .Caption = EditListMenuName,
            .OnAction = "XDIFMenuEditActiveList",
            .FaceId = 584,
            .Enabled = True
        }

        menuCommandBarButtons.Add(editButton)

        Dim deleteButton = New MenuCommandBarButton With {
            .Tag = "DeleteCommandBarControl",
            .Caption = RemoveListMenuName,
            .OnAction = "XDIFContextMenuDeleteObject",
            .FaceId = 214,
            .Enabled = True
        }

        menuCommandBarButtons.Add(deleteButton)

        Dim refreshButton = New MenuCommandBarButton With {
            .Tag = "RefreshCommandBarControl",
            .Caption = RefreshListMenuName,
            .OnAction = "XDIFRefreshObject",
            .FaceId = 2608,
            .Enabled = True
        }

        menuCommandBarButtons.Add(refreshButton)

        Dim resetButton = New MenuCommandBarButton With {
            .Tag = "ResetCommandBarControl",
            .Caption = ResetListMenuName,
            .OnAction = "XDIFResetObject",
            .FaceId = 37,
            .Enabled = True
        }

        menuCommandBarButtons.Add(resetButton)
        Dim lowerGroup As Boolean = True

        ' The column chooser is offered only when the source object allows query editing.
        If sourceObject.IsQueryEditPossible Then
            Dim editColumnsButton = New MenuCommandBarButton With {
                .Tag = "EditColumnsCommandBarControl",
                .Caption = EditListColumnsMenuName,
                .OnAction = "XDIFMenuEditColumnsActiveList",
                .FaceId = 988,
                .Enabled = True,
                .BeginGroup = True
            }
            menuCommandBarButtons.Add(editColumnsButton)
            lowerGroup = False
        End If

        Dim editOptionsButton = New MenuCommandBarButton With {
            .Tag = "EditOptionsCommandBarControl",
            .Caption = EditListOptionsMenuName,
            .OnAction = "XDIFMenuEditOptionsActiveList",
            .FaceId = 855,
            .Enabled = True,
            .BeginGroup = lowerGroup
        }

        menuCommandBarButtons.Add(editOptionsButton)

        ' The same button list goes to the submenu on both bars. AddToSubMenu finds each submenu
        ' by menuName, so this must be the caption the caller passed to AddSubMenu.
        AddToSubMenu(menuName, DefaultCommandBarName, menuCommandBarButtons)
        AddToSubMenu(menuName, TableCommandBarName, menuCommandBarButtons)
    End Sub

    ''' <summary>
    ''' Validation lists get select-item first, then edit, remove and refresh as a group, then reset
    ''' and the column chooser only when query editing is possible, then resize and options. Without
    ''' the chooser, the layout is select | edit remove refresh resize | options. With it, the
    ''' layout is select | edit remove refresh reset | columns resize options.
    ''' </summary>
    Private Shared Sub AddValidationSubmenuItems(ByVal application As IApplication, ByVal sourceObject As XDIFObjectBase, ByVal menuName As String)
        Dim menuCommandBarButtons = New List(Of MenuCommandBarButton)

        Dim selectButton = New MenuCommandBarButton With {
            .Tag = "SelectCommandBarControl",
            .Caption = SelectDropdownItemMenuItem,
            .OnAction = "XDIFMenuSelectValidationValue",
            .FaceId = 183,
            .Enabled = True
        }

        menuCommandBarButtons.Add(selectButton)

        Dim editButton = New MenuCommandBarButton With {
            .Tag = "EditCommandBarControl",
            .Caption = EditListMenuName,
            .OnAction = "XDIFMenuEditValidationList",
            .FaceId = 584,
            .Enabled = True,
            .BeginGroup = True
        }

        menuCommandBarButtons.Add(editButton)

        Dim deleteButton = New MenuCommandBarButton With {
            .Tag = "DeleteCommandBarControl",
            .Caption = RemoveListMenuName,
            .OnAction = "XDIFContextMenuDeleteObject",
            .FaceId = 214,
            .Enabled = True
        }

        menuCommandBarButtons.Add(deleteButton)

        Dim refreshButton = New MenuCommandBarButton With {
            .Tag = "RefreshCommandBarControl",
            .Caption = RefreshListMenuName,
            .OnAction = "XDIFRefreshObject",
            .FaceId = 2608,
            .Enabled = True
        }

        menuCommandBarButtons.Add(refreshButton)

        Dim BeginGroup As Boolean = True

        ' BeginGroup records whether a separator is still needed before options, and it is cleared
        ' once the column chooser has supplied one.
        If sourceObject.IsQueryEditPossible Then

            Dim resetButton = New MenuCommandBarButton With {
                .Tag = "ResetCommandBarControl",
                .Caption = ResetListMenuName,
                .OnAction = "XDIFResetObject",
                .FaceId = 37,
                .Enabled = True
            }

            menuCommandBarButtons.Add(resetButton)

            Dim columnsButton = New MenuCommandBarButton With {
                .Tag = "EditColumnsCommandBarControl",
                .Caption = EditListColumnsMenuName,
                .OnAction = "XDIFMenuEditColumnsActiveValidationList",
                .FaceId = 988,
                .Enabled = True,
                .BeginGroup = True
            }

            menuCommandBarButtons.Add(columnsButton)
            BeginGroup = False
        End If

        Dim sizeButton = New MenuCommandBarButton With {
            .Tag = "ChangeSizeCommandBarButton",
            .Caption = ChangeSizeMenuName,
            .OnAction = "XDIFMenuSelectValidationSize",
            .FaceId = 442,
            .Enabled = True
        }

        menuCommandBarButtons.Add(sizeButton)

        Dim optionsButton = New MenuCommandBarButton With {
            .Tag = "EditOptionsCommandBarControl",
            .Caption = EditListOptionsMenuName,
            .OnAction = "XDIFMenuEditOptionsActiveValidationList",
            .FaceId = 855,
            .Enabled = True,
            .BeginGroup = BeginGroup
        }

        menuCommandBarButtons.Add(optionsButton)

        AddToSubMenu(menuName, DefaultCommandBarName, menuCommandBarButtons)
        AddToSubMenu(menuName, TableCommandBarName, menuCommandBarButtons)
    End Sub


    ''' <summary>
    ''' Tables have no query-edit variants: edit, remove and refresh, then options, which always
    ''' starts its own group. The refresh and options buttons are both built before they are
    ''' appended, which keeps this order.
    ''' </summary>
    Private Shared Sub AddTableSubmenuItems(ByVal application As IApplication, ByVal menuName As String)
        Dim menuCommandBarButtons = New List(Of MenuCommandBarButton)

        Dim editButton = New MenuCommandBarButton With {
            .Tag = "EditCommandBarControl",
            .Caption = EditTableMenuName,
            .OnAction = "XDIFMenuEditActiveTable",
            .FaceId = 584,
            .Enabled = True
        }

        menuCommandBarButtons.Add(editButton)

        Dim deleteButton = New MenuCommandBarButton With {
            .Tag = "DeleteCommandBarControl",
            .Caption = RemoveTableMenuName,
            .OnAction = "XDIFContextMenuDeleteObject",
            .FaceId = 214,
            .Enabled = True
        }

        menuCommandBarButtons.Add(deleteButton)

        Dim refreshButton = New MenuCommandBarButton With {
            .Tag = "RefreshCommandBarControl",
            .Caption = RefreshTableMenuName,
            .OnAction = "XDIFRefreshObject",
            .FaceId = 2608,
            .Enabled = True
        }

        Dim optionsButton = New MenuCommandBarButton With {
            .Tag = "EditOptionsCommandBarControl",
            .Caption = EditListOptionsMenuName,
            .OnAction = "XDIFMenuEditOptionsActiveList",
            .FaceId = 855,
            .Enabled = True,
            .BeginGroup = True}

        menuCommandBarButtons.Add(refreshButton)
        menuCommandBarButtons.Add(optionsButton)

        AddToSubMenu(menuName, DefaultCommandBarName, menuCommandBarButtons)
        AddToSubMenu(menuName, TableCommandBarName, menuCommandBarButtons)

    End Sub

    Private Shared Sub AddPivotTableSubmenuItems(ByVal application As IApplication, ByVal sourceObject As XDIFObjectBase, ByVal menuName As String)
        ' Pivot-style objects use the PivotTable Context Menu bar. When more than one sheet is
        ' selected, the submenu is added disabled and no buttons are added to it.
        Dim singleSheetSelected = application.ActiveWindow.SelectedSheets.HasAtMost(1)
        AddSubMenu(application, PivotTableCommandBarName, menuName, singleSheetSelected)

        If singleSheetSelected Then
            Dim menuCommandBarButtons = New List(Of MenuCommandBarButton)

            Dim editButton = New MenuCommandBarButton With {
                .Tag = "EditPivotTableCommandBarControl",
                .Caption = EditPivotTableMenuName,
                .OnAction = "XDIFContextMenuEditPivotObject",
                .FaceId = 457,
                .Enabled = True}

            Dim deleteButton = New MenuCommandBarButton With {
                .Tag = "RemovePivotTableCommandBarControl",
                .Caption = RemovePivotTableMenuName,
                .OnAction = "XDIFContextMenuDeleteObject",
                .FaceId = 1786,
                .Enabled = True}

            Dim refreshButton = New MenuCommandBarButton With {
            .Tag = "RefreshCommandBarControl",
            .Caption = RefreshPivotTableMenuName,
            .OnAction = "XDIFRefreshObject",
            .FaceId = 2608,
            .Enabled = True}

            menuCommandBarButtons.AddRange({editButton, deleteButton, refreshButton})

            ' Reset and the column chooser appear only when query editing is possible. The chooser
            ' starts a new group, and options, which is added last, never does.
            If sourceObject.IsQueryEditPossible Then

                Dim resetButton = New MenuCommandBarButton With {
                    .Tag = "ResetCommandBarControl",
                    .Caption = ResetPivotMenuName,
                    .OnAction = "XDIFResetObject",
                    .FaceId = 37,
                    .Enabled = True}

                menuCommandBarButtons.Add(resetButton)

                Dim columnsButton = New MenuCommandBarButton With {
                    .Tag = "EditColumnsCommandBarControl",
                    .Caption = EditListColumnsMenuName,
                    .OnAction = "XDIFMenuEditColumnsActivePivotTable",
                    .FaceId = 988,
                    .Enabled = True,
                    .BeginGroup = True}

                menuCommandBarButtons.Add(columnsButton)
            End If

            Dim optionsButton = New MenuCommandBarButton With {
            .Tag = "EditOptionsCommandBarControl",
            .Caption = EditListOptionsMenuName,
            .OnAction = "XDIFMenuEditOptionsActiveList",
            .FaceId = 855,
            .Enabled = True,
            .BeginGroup = False}

            menuCommandBarButtons.Add(optionsButton)

            ' Buttons go only to the pivot bar. The Cell and List Range Popup submenus that
            ' BuildRightClickMenu adds for these types get none from this method.
            AddToSubMenu(menuName, PivotTableCommandBarName, menuCommandBarButtons)

        End If
    End Sub

    ''' <summary>
    ''' Adds one control to a worksheet-menu popup, either appended when before is -1 or inserted at
    ''' that 1-based position, and always enabled and temporary. Every control is tagged with the
    ''' product name. FaceId is set only on buttons and only when it is neither 0 nor -1, so callers
    ''' that leave it out keep Excel's default face.
    ''' </summary>
    Private Shared Function InsertCommandBarControl(ByVal commandBar As ICommandBarControl, ByVal controlType As MsoControlType, ByVal caption As String, ByVal onAction As String, ByVal beginGroup As Boolean, ByVal before As Integer, Optional ByVal faceId As Integer = 0) As ICommandBarControl

        Dim newCommandBarControl As ICommandBarControl
        If before <> -1 Then
            ' Both callers pass popups, which this cast requires.
            newCommandBarControl = CType(commandBar, ICommandBarPopup).Controls.Add(controlType, , , before, True)
        Else
            newCommandBarControl = CType(commandBar, ICommandBarPopup).Controls.Add(controlType, , , , True)
        End If

        newCommandBarControl.BeginGroup = beginGroup
        newCommandBarControl.Enabled = True
        newCommandBarControl.Caption = caption
        newCommandBarControl.OnAction = onAction
        newCommandBarControl.Tag = AppSettingsHelpers.ProductName
        If controlType = MsoControlType.msoControlButton AndAlso faceId <> 0 And faceId <> -1 Then
            CType(newCommandBarControl, ICommandBarButton).FaceId = faceId
        End If

        Return newCommandBarControl
    End Function
#End Region

#Region "Re-usable Code"

#Region "Adding CommandBars"

    ''' <summary>
    '''     Add a submenu to the default cell right click menu.
    '''     This enables the menu item.
    ''' </summary>
    ''' <param name="application">The ExcelOM application instance.</param>
    ''' <param name="caption">The caption to use for the submenu.</param>
    Private Shared Sub AddSubMenu(ByVal application As IApplication, ByVal caption As String)
        AddSubMenu(application, DefaultCommandBarName, caption)
    End Sub

    Private Shared Sub AddSubMenu(ByVal application As IApplication, ByVal commandBarName As String, ByVal caption As String)
        ' Overload that adds the submenu enabled.
        AddSubMenu(application, commandBarName, caption, True)
    End Sub

    ''' <summary>
    ''' Adds a temporary popup with the caption to every bar cached under the name. A failure on one
    ''' bar is logged and the loop moves on, so a partial menu is possible. The popup is later found
    ''' again by caption in AddToSubMenu.
    ''' </summary>
    Private Shared Sub AddSubMenu(ByVal application As IApplication, ByVal commandBarName As String, ByVal caption As String, ByVal enabled As Boolean)

        For Each commandBar In GetCommandBars(commandBarName)

            Try
                Using popup = CType(commandBar.Controls.Add(MsoControlType.msoControlPopup, , , , True), ICommandBarPopup)
                    popup.Caption = caption
                    popup.Enabled = enabled
                End Using
            Catch ex As Exception
                Trace.WriteLine(String.Format("Failed to add '{0}' to '{1}'. {2}", caption, commandBarName, ex.Message), "Error")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Finds the submenu by caption on each bar cached under the name and adds the buttons to it.
    ''' One Try covers the whole loop, so if the lookup or cast throws on one bar, later bars with
    ''' that name are skipped and the error is logged as a missing bar.
    ''' </summary>
    Private Shared Sub AddToSubMenu(ByVal subMenuCaption As String, ByVal commandBarName As String, ByVal menuCommandBarButtons As IEnumerable(Of MenuCommandBarButton))

        Try
            Dim commandBars = GetCommandBars(commandBarName)
            For Each commandBar In commandBars
                Using subMenu = CType(commandBar.Controls(subMenuCaption), ICommandBarPopup)
                    AddToSubMenu(subMenu, menuCommandBarButtons)
                End Using
            Next

        Catch ex As Exception
            Trace.WriteLine(String.Format("Command bar '{0}' not found. {1}", commandBarName, ex.Message), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Copies each button value onto a new temporary button in the popup, in list order. A Nothing
    ''' popup, such as one returned by a failed AddSubMenuToSubMenu, adds nothing. An exception
    ''' stops the rest of that list.
    ''' </summary>
    Private Shared Sub AddToSubMenu(ByVal subMenu As ICommandBarPopup, ByVal menuCommandBarButtons As IEnumerable(Of MenuCommandBarButton))
        If subMenu IsNot Nothing Then

            Try
                For Each buttonInfo In menuCommandBarButtons
                    Using commandBarButton = CType(subMenu.Controls.Add(MsoControlType.msoControlButton, , , , True), ICommandBarButton)
                        commandBarButton.Tag = buttonInfo.Tag
                        commandBarButton.Caption = buttonInfo.Caption
                        commandBarButton.OnAction = buttonInfo.OnAction
                        commandBarButton.FaceId = buttonInfo.FaceId
                        commandBarButton.Enabled = buttonInfo.Enabled
                        commandBarButton.BeginGroup = buttonInfo.BeginGroup
                        commandBarButton.Parameter = buttonInfo.Parameter
                    End Using
                Next
            Catch ex As Exception
                Trace.WriteLine(String.Format("Failed to add buttons to '{0}'. {1}", subMenu.Caption, ex.Message), "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the new nested popup, or Nothing when the parent is Nothing or the add fails, so
    ''' callers can pass the result straight to AddToSubMenu. The returned wrapper is not disposed
    ''' here because callers keep using it.
    ''' </summary>
    Private Shared Function AddSubMenuToSubMenu(ByVal subMenu As ICommandBarPopup, ByVal subMenuName As String) As ICommandBarPopup
        Dim newSubMenu As ICommandBarPopup = Nothing
        If subMenu IsNot Nothing Then

            Try
                newSubMenu = CType(subMenu.Controls.Add(MsoControlType.msoControlPopup, , , , True), ICommandBarPopup)
                newSubMenu.Caption = subMenuName
            Catch ex As Exception
                Trace.WriteLine(String.Format("Failed to add '{0}' to '{1}'. {2}", subMenuName, subMenu.Caption, ex.Message), "Error")
            End Try
        End If

        Return newSubMenu
    End Function

    ''' <summary>
    ''' Adds a plain button directly to each bar cached under the name, with no submenu. It is used
    ''' for the lone remove action and for single or unavailable drill-downs, and passing enabled
    ''' False shows a greyed-out entry.
    ''' </summary>
    Private Shared Sub AddToContextMenu(ByVal menuTag As String, ByVal caption As String, ByVal onAction As String, ByVal faceId As Integer, ByVal commandBarName As String, ByVal application As IApplication, Optional ByVal enabled As Boolean = True)
        For Each commandBar In GetCommandBars(commandBarName)

            Try
                Using commandBarButton = CType(commandBar.Controls.Add(MsoControlType.msoControlButton, , , , True), ICommandBarButton)
                    commandBarButton.Tag = menuTag
                    commandBarButton.Caption = caption
                    commandBarButton.OnAction = onAction
                    commandBarButton.FaceId = faceId
                    commandBarButton.Enabled = enabled
                End Using
            Catch ex As Exception
                Trace.WriteLine(String.Format("Failed to add '{0}' to '{1}'. {2}", caption, commandBarName, ex.Message), "Error")
            End Try
        Next
    End Sub

#End Region

#Region "Removing CommandBars"


    Private Shared Sub RemoveFromContextMenu(ByVal itemName As String, ByVal commandBarName As String, ByVal application As IApplication)

        ' Single-caption form of the array overload.
        RemoveFromContextMenu({itemName}, commandBarName, application)

    End Sub

    ''' <summary>
    ''' Deletes each top-level control whose caption exactly matches one of itemNames on every bar
    ''' cached under the name. The loop counts down so that deleting a later match never shifts an
    ''' earlier one; with three matches it deletes the third, then the second, then the first. Any
    ''' exception ends the whole pass for that bar name and is logged.
    ''' </summary>
    Private Shared Sub RemoveFromContextMenu(ByVal itemNames As String(), ByVal commandBarName As String, ByVal application As IApplication)
        Try
            Dim commandBars = GetCommandBars(commandBarName)
            For Each commandBar In commandBars
                Dim controls As ICommandBarControls = commandBar.Controls
                Dim toRemove = controls.Where(Function(i) itemNames.Contains(i.Caption))
                For itemIndex As Integer = toRemove.Count - 1 To 0 Step -1
                    toRemove(itemIndex).Delete()
                Next
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("Command bar '{0}' not found. {1}", commandBarName, ex.Message), "Error")
        End Try
    End Sub


#End Region


#End Region


#Region "Drill Down Menus"

#Region "Re-usable Code"
    ''' <summary>
    '''     Creates a drilldown sub menu for each drill down function reference.
    '''     This code is shared between both drill down and compare.
    '''     <remarks>This method does not create command buttons under the submenu.</remarks>
    ''' </summary>
    ''' <param name="functionIndex">An index into the functions parameter.</param>
    ''' <param name="functions">The enumerable list of drill down functions (batch functions).</param>
    ''' <param name="application">The ExcelOM application instance.</param>
    ''' <returns>
    '''     Returns a collection of sub menus so that buttons
    '''     can be added to all menus.
    ''' </returns>
    Private Shared Function AddFunctionDrilldownSubmenus(ByVal functionIndex As Integer, ByVal functions As ICollection(Of Fenmetia.Insight.Configuration.Function), ByVal activeCellText As String, ByVal application As IApplication) As IDictionary(Of String, ICommandBarPopup)


        ' Per-function submenus are built only when there are at least two functions. With fewer
        ' it returns Nothing, and AddDrilldown then puts the buttons straight on its main submenu.
        If Not functions.HasAtLeast(2) Then
            Return Nothing
        End If

        ' Resolves the drill-down popup on each Cell and List Range Popup bar. These popups must
        ' already exist, which AddDrilldown ensures by calling AddSubMenu first.
        Dim defaultCommandBars = GetCommandBarPopups(DrillDownMenuName, DefaultCommandBarName)
        Dim tableCommandBars = GetCommandBarPopups(DrillDownMenuName, TableCommandBarName)

        Dim function_ As [Function] = functions(functionIndex)
        ' User values are read from the cell text at this function's position, turned into
        ' arguments and de-duplicated. They are then combined with the function's connection to
        ' build the parameters used in the caption and the Parameters submenu.
        Dim userValues = RangeHelpers.GetUserValuesFromCellText(activeCellText, functions, functionIndex)
        Dim userArguments As List(Of IArgument) = application.CreateArgumentCollection(userValues)
        userArguments.DistinctArrayValues()

        Dim functionConnection As Connection = ConnectionManager.GetConnection(function_, userArguments)
        Dim userParameters = ParameterCollection.CreateUserParameters(function_, functionConnection, userArguments)

        ' Captions are numbered from one, so functionIndex 0 gives a caption starting with 1.
        ' followed by the function's drill-down menu name with its parameter tokens replaced.
        Dim functionGroupName As String = (functionIndex + 1) & ". " &
                                          FormatStringManager.ReplaceParameterTokens(function_,
                                                                                     function_.DrilldownMenuName,
                                                                                     userParameters,
                                                                                     functionConnection.DataProvider.ParameterPrefix,
                                                                                     32767,
                                                                                     True)

        ' Keys combine the function name, the bar name with its position among same-named bars,
        ' and the user values, so each bar gets at most one submenu for this function per call.
        ' The dictionary's values are the submenus that AddDrilldown fills with buttons.
        Dim newSubMenus As New Dictionary(Of String, ICommandBarPopup)()

        For defaultCommandBarIndex As Integer = 0 To defaultCommandBars.Count() - 1
            Dim defaultCommandBar = defaultCommandBars(defaultCommandBarIndex)

            ' Have we done this menu yet...
            Dim uniqueMenuItem = New List(Of String) From {
                    function_.Name, DefaultCommandBarName & defaultCommandBarIndex
                }
            uniqueMenuItem.AddRange(userValues)

            Dim uniqueKey As String = String.Concat(uniqueMenuItem)
            If Not newSubMenus.ContainsKey(uniqueKey) Then
                ' If AddSubMenuToSubMenu returns Nothing, that bar's parameters and buttons are
                ' dropped, but the key is still recorded.
                Dim newSubMenu = AddSubMenuToSubMenu(defaultCommandBar, functionGroupName)
                AddDrilldownParametersSubMenu(newSubMenu, userParameters)
                newSubMenus.Add(uniqueKey, newSubMenu)
            End If


        Next

        ' The same steps for the table bars. The bar name in the key keeps these entries apart
        ' from Cell bar entries at the same index.
        For tableCommandBarIndex As Integer = 0 To tableCommandBars.Count() - 1
            Dim tableCommandBar = tableCommandBars(tableCommandBarIndex)

            ' Have we done this menu yet...
            Dim uniqueMenuItem = New List(Of String) From {
                    function_.Name, TableCommandBarName & tableCommandBarIndex
                }
            uniqueMenuItem.AddRange(userValues)

            Dim uniqueKey As String = String.Concat(uniqueMenuItem)
            If Not newSubMenus.ContainsKey(uniqueKey) Then
                Dim newSubMenu = AddSubMenuToSubMenu(tableCommandBar, functionGroupName)
                AddDrilldownParametersSubMenu(newSubMenu, userParameters)
                newSubMenus.Add(uniqueKey, newSubMenu)
            End If


        Next

        Return newSubMenus
    End Function

    ''' <summary>
    '''     Calls routine to add compare submenu.
    ''' </summary>
    ''' <param name="cell1Text">The contents of the first cell in a range selection of two cells.</param>
    ''' <param name="cell2Text">The contents of the second cell in a range selection of two cells.</param>
    ''' <param name="application">The ExcelOM application model instance.</param>
    Private Shared Sub AddCompare(ByVal cell1Text As String, ByVal cell2Text As String, ByVal application As IApplication)
        ' Both lists go to the comparable-drill-down helper and are then merged with Union, which
        ' drops functions that appear in both. Only the first entry of the helper's result
        ' supplies the drill-downs, and AddDrilldown runs in compare mode with the two cells' text
        ' joined together.
        Dim cellFunctions = New List(Of [Function])()
        Dim compareFunctions = New List(Of [Function])()
        Dim comparableDrillDowns As IEnumerable(Of DrillDown) = RangeHelpers.GetComparableDrillDowns(cell1Text, cell2Text, cellFunctions, compareFunctions).First().Value

        AddDrilldown(cell1Text & cell2Text, application, comparableDrillDowns, Union(cellFunctions, compareFunctions).ToArray(), True)
    End Sub

    ''' <summary>
    '''     Calls routine to add drill-down submenu
    ''' </summary>
    ''' <param name="activeCellText">The contents of the active cell.</param>
    ''' <param name="application">The ExcelOM application model instance.</param>
    Private Shared Sub AddDrilldown(ByVal activeCellText As String, ByVal application As IApplication)
        ' Function definitions are reloaded from configuration on each call before the cell text
        ' is matched. The empty functions list is handed to the helper and then used as the
        ' function list for the menu.
        FunctionManager.LoadFromConfigurationManager()
        Dim functions As List(Of Fenmetia.Insight.Configuration.Function) = New List(Of [Function])()
        Dim functionTextDrilldowns As IEnumerable(Of DrillDown) = RangeHelpers.GetFunctionTextDrilldowns(activeCellText, functions)
        AddDrilldown(activeCellText, application, functionTextDrilldowns, functions, False)
    End Sub

    ''' <summary>
    '''     Clean up the menu items in various command bars to remove any of our custom menu items
    '''     that were previously added by a crash in a previous workbook. This is so that the
    '''     caption etc can be updated and we are left with only one dataobject specific
    '''     menu item.
    ''' </summary>
    Private Shared Sub CleanUpDrillDownMenus(ByVal application As IApplication)

        ' Removal is by caption on the Cell and List Range Popup bars. This covers both a submenu
        ' and a single drill-down button, since both use the same caption.
        RemoveFromContextMenu(DrillDownMenuName, DefaultCommandBarName, application)
        RemoveFromContextMenu(DrillDownMenuName, TableCommandBarName, application)
        RemoveFromContextMenu(CompareMenuName, DefaultCommandBarName, application)
        RemoveFromContextMenu(CompareMenuName, TableCommandBarName, application)


    End Sub

    ''' <summary>
    '''     Add drill-down or compare menu item to the existing right click menu.
    ''' </summary>
    ''' <param name="activeCellText">The contents of the active cell.</param>
    ''' <param name="application">The ExcelOM application model instance.</param>
    ''' <param name="drilldowns">Drilldowns valid for the active cell.</param>
    ''' <param name="functions">Functions valid for the active cell.</param>
    ''' <param name="compareMode">Compare mode - files against each other as opposed to drilling into the active file.</param>
    Private Shared Sub AddDrilldown(ByVal activeCellText As String,
                                    ByVal application As IApplication,
                                    ByVal drilldowns As IEnumerable(Of DrillDown),
                                    ByVal functions As ICollection(Of [Function]),
                                    ByVal compareMode As Boolean)


        ' Compare mode uses the compare caption, read from the same resource key as
        ' CompareMenuName.
        Dim menuName As String = If(compareMode, ResourceHelper.GetString("Menu", "CompareMenuName"), DrillDownMenuName)

        'Clean up the menu items in various command bars to remove any of our custom menu items
        'that were previously added by a crash in a previous workbook. This is so that the 
        'caption etc can be updated and we are left with only one dataobject specific
        'menu item.
        CleanUpDrillDownMenus(application)

        If (drilldowns.Any()) Then

            Dim mainSubMenuTag As String
            ' Exactly one drill-down becomes a single top-level button with its own face and no
            ' submenu or Parameter.
            If drilldowns.Count = 1 Then

                mainSubMenuTag = If(compareMode, "XDIFCompare", "XDIFDrilldown")

                AddToContextMenu("EditCommandBarControl", menuName, mainSubMenuTag, drilldowns.Single().FaceId, DefaultCommandBarName, application)
                AddToContextMenu("EditCommandBarControl", menuName, mainSubMenuTag, drilldowns.Single().FaceId, TableCommandBarName, application)

            Else

                ' Two or more drill-downs get a submenu on both bars, which is filled below.
                AddSubMenu(application, DefaultCommandBarName, menuName)
                AddSubMenu(application, TableCommandBarName, menuName)

                Dim drillIndex As Int32 = 0
                Dim functionIndex As Int32 = 0
                Dim drillDownLookup = New List(Of KeyValuePair(Of [Function], IEnumerable(Of DrillDown)))

                ' Compare mode pairs all comparable drill-downs with the first function only.
                ' Otherwise each function is paired with a copy of its drill-downs, and
                ' ResolveVisibilities below works on those copies.
                If compareMode Then
                    'Add Only files
                    drillDownLookup.Add(New KeyValuePair(Of [Function], IEnumerable(Of DrillDown))(functions.First, drilldowns))
                Else
                    For Each function_ As Fenmetia.Insight.Configuration.Function In functions
                        'Deep copy so we can edit it.
                        drillDownLookup.Add(New KeyValuePair(Of [Function], IEnumerable(Of DrillDown))(function_, function_.Drilldowns.DeepClone()))
                    Next
                End If

                ' In single-function and compare modes, buttons collect here and go to the main
                ' submenu at the end. With per-function submenus, each button is sent to those
                ' submenus as soon as it is made, and the list is then cleared.
                Dim menuCommandBarButtons As New List(Of MenuCommandBarButton)
                Dim functionGroupMenusLookup As IDictionary(Of String, ICommandBarPopup) = Nothing 'For multiple drilldown functions

                ' drillDownCount and functionIndex both advance once per function, so the submenu
                ' index and the user-value index stay equal.
                Dim drillDownCount = 0
                For Each drillDownFunction In drillDownLookup
                    'if we have more than one functions then build groups or sub menus
                    'One for each function, otherwise we just add the drill-downs directly
                    functionGroupMenusLookup = If(compareMode, Nothing, AddFunctionDrilldownSubmenus(drillDownCount, functions, activeCellText, application))
                    drillDownCount += 1

                    Dim function_ As [Function] = drillDownFunction.Key
                    ' Compare mode resolves no user values and keeps the drill-downs' visibility
                    ' as given.
                    Dim userValues = If(compareMode, Enumerable.Empty(Of String)(), RangeHelpers.GetUserValuesFromCellText(activeCellText, functions, functionIndex))

                    If Not compareMode Then
                        drillDownFunction.Value.ResolveVisibilities(function_, userValues)
                    End If


                    ' drillIndex counts every drill-down, visible or not, across all functions,
                    ' and it becomes the button's Parameter. For example, function A with three
                    ' drill-downs (the second hidden) followed by function B with two gives
                    ' parameters 0, 2, 3 and 4.
                    For visibleDrilldownIndex As Integer = 0 To drillDownFunction.Value.Count() - 1
                        Dim currentDrillDown As DrillDown = drillDownFunction.Value(visibleDrilldownIndex)

                        If currentDrillDown.Visible.IsTrue() Then
                            Dim description As String = currentDrillDown.Description

                            'If we have just one drilldown we don't want to keep the generic "Drill Down" name, we should number it.
                            If description.Equals("Drill Down") AndAlso (functions.Count() = 1 Or visibleDrilldownIndex > 0) Then
                                description &= " " & (visibleDrilldownIndex + 1)
                            End If

                            ' The first drill-down of each function, or any drill-down flagged
                            ' BeginGroup, starts a separator group.
                            Dim drillDownButton = New MenuCommandBarButton With {
                                .Tag = "EditCommandBarControl",
                                .Caption = description,
                                .OnAction = If(compareMode, "XDIFCompare", "XDIFDrillDown"),
                                .FaceId = currentDrillDown.FaceId,
                                .Enabled = True,
                                .Parameter = drillIndex.ToString(),
                                .BeginGroup = currentDrillDown.BeginGroup OrElse visibleDrilldownIndex = 0
                                }

                            menuCommandBarButtons.Add(drillDownButton)


                            If functionGroupMenusLookup IsNot Nothing Then
                                ' One for Each Excel 
                                ' two cell command bars (Cell and Table) are present in. 
                                ' These are the values in the dictionary.
                                For Each subMenu In functionGroupMenusLookup
                                    AddToSubMenu(subMenu.Value, menuCommandBarButtons)
                                Next

                                ' Clearing after the copy keeps the final AddToSubMenu calls from
                                ' adding the same button to the main submenu too.
                                menuCommandBarButtons.Clear()

                            End If
                        End If

                        drillIndex += 1
                    Next

                    functionIndex += 1

                Next

                ' Add parameters menu button to all sub menus.
                If functionGroupMenusLookup Is Nothing And Not compareMode Then

                    'Find the default parameters for this drilldown...
                    Dim function_ As [Function] = functions(0)

                    ' This single-function case applies when fewer than two functions left
                    ' functionGroupMenusLookup as Nothing. Parameters come from the first function
                    ' and the values at index 0, and a Parameters submenu is added inside the main
                    ' drill-down submenu on each bar.
                    Dim userValues = RangeHelpers.GetUserValuesFromCellText(activeCellText, functions, 0)
                    Dim userArguments As List(Of IArgument) = application.CreateArgumentCollection(userValues)
                    Dim functionConnection As Connection = ConnectionManager.GetConnection(function_, userArguments)

                    userArguments.DistinctArrayValues()

                    Dim userParameters As ParameterCollection = ParameterCollection.CreateUserParameters(function_, functionConnection, userArguments)

                    'Add to all menus, as they will be there as Cell and Table.
                    Dim defaultCommandBars = GetCommandBarPopups(menuName, DefaultCommandBarName)
                    For Each popup In defaultCommandBars
                        AddDrilldownParametersSubMenu(popup, userParameters)
                    Next

                    Dim tableCommandBars = GetCommandBarPopups(menuName, TableCommandBarName)
                    For Each popup In tableCommandBars
                        AddDrilldownParametersSubMenu(popup, userParameters)
                    Next

                End If

                ' Add a sub menu for each drilldown function or Compare Group
                AddToSubMenu(menuName, DefaultCommandBarName, menuCommandBarButtons)
                AddToSubMenu(menuName, TableCommandBarName, menuCommandBarButtons)
            End If
        Else
            'Add a default menu item that will throw a nice message explaining why the drill down is not available.
            AddToContextMenu("EditCommandBarControl", menuName, "XDIFDrilldown",
                             462, DefaultCommandBarName, application, False)
            AddToContextMenu("EditCommandBarControl", menuName, "XDIFDrilldown",
                             462, TableCommandBarName, application, False)
        End If
    End Sub

    ''' <summary>
    ''' Builds a Parameters submenu that lists each visible parameter with a value as a caption-only
    ''' button in the form DisplayName: value, with no OnAction. If the Parameters popup could not
    ''' be created, the final AddToSubMenu adds nothing.
    ''' </summary>
    Private Shared Sub AddDrilldownParametersSubMenu(ByVal menuToAddTo As ICommandBarPopup, ByVal parameters As IEnumerable(Of Parameter))
        Dim menuCommandBarButtons As New List(Of MenuCommandBarButton)

        Dim parametersMenu As ICommandBarPopup = AddSubMenuToSubMenu(menuToAddTo, "Parameters")

        For Each param In parameters
            If param.IsVisible AndAlso param.UserValue.Value IsNot Nothing Then
                'Get the string value of the parameter...

                Dim paramValue As String
                ' Collections are rendered as CSV twice, with different limit arguments. When the
                ' 255 rendering is longer than the 100 one, an ellipsis is added to show that the
                ' shorter text was cut.
                If TypeOf (param.UserValue.Value) Is ICollection Then
                    paramValue = CType(param.UserValue.Value, ICollection).ToCSVString(False, 100)
                    If CType(param.UserValue.Value, ICollection).ToCSVString(False, 255).Length > paramValue.Length Then
                        paramValue &= "..."
                    End If
                Else
                    ' Scalars pass through ResolveError first. Text over 100 characters is cut to
                    ' 100 and an ellipsis is appended, so a 130-character value becomes 103
                    ' characters.
                    paramValue = UserValuesManager.ResolveError(param.UserValue.Value).ToString()
                    If paramValue.Length > 100 Then
                        paramValue = paramValue.Substring(0, 100) & "..."
                    End If
                End If

                ' Command bar captions treat a single ampersand as an accelerator marker, so each
                ' one is doubled to display literally; for example, A&B becomes A&&B.
                paramValue = paramValue.Replace("&", "&&")
                Dim mainSubMenuTag = param.DisplayName & ": " & paramValue

                menuCommandBarButtons.Add(New MenuCommandBarButton With {.Caption = mainSubMenuTag})
            End If
        Next

        AddToSubMenu(parametersMenu, menuCommandBarButtons)
    End Sub


#End Region

    ''' <summary>
    ''' Determine if the menu item is enabled based on whether something can be edited, and whether the worksheet contains protection.
    ''' </summary>
    ''' <param name="currentObject">The current XDIFObject for the selected range.</param>
    ''' <param name="range">The selected range.</param>
    ''' <param name="checkProtection">True to check for worksheet protection.</param>
    Private Shared Function EnableMenuItem(currentObject As DataObject, Range As IRange, checkProtection As Boolean) As Boolean

        ' Returns True only when the object allows query editing and, if checkProtection is set,
        ' the worksheet's contents are not protected. When editing is not allowed, protection is
        ' never consulted.
        If currentObject.AllowQueryEditing Then
            If Not checkProtection Then
                Return True
            Else
                Return Not Range.Worksheet.ProtectContents
            End If
        Else
            Return False
        End If
    End Function


#End Region

#Region "Command Bar Controls Helpers"
    ''' <summary>
    ''' Lazy iterator that yields, from each bar cached under the name, the control with the given
    ''' caption when it is a popup; any other control type is logged and skipped. Because it is
    ''' lazy, the lookup runs again each time the result is enumerated.
    ''' </summary>
    Private Shared Iterator Function GetCommandBarPopups(ByVal subMenuCaption As String, ByVal commandBarName As String) As IEnumerable(Of ICommandBarPopup)
        For Each commandBar In GetCommandBars(commandBarName)
            Dim item As ICommandBarControl = commandBar.Controls(subMenuCaption)
            If TypeOf item Is ICommandBarPopup Then
                Yield CType(item, ICommandBarPopup)
            Else
                Trace.WriteLine(String.Format("GetCommandBarPopups skipped unexpected {0} '{1}' on '{2}' command bar.", item.GetType().Name, subMenuCaption, commandBar.Name))
            End If
        Next
    End Function

    ''' <summary>
    ''' Scans every command bar in the application and yields a clone of each one whose name is in
    ''' the list. Every matching bar is returned, so bars that share a name are all kept.
    ''' </summary>
    Private Shared Iterator Function GetCommandBarsFromExcel(ByVal application As IApplication, ByVal names As String()) As IEnumerable(Of ICommandBar)
        For Each commandBar In application.CommandBars
            If names.Contains(commandBar.Name) Then
                Yield commandBar.Clone()
            End If
        Next
    End Function

#End Region

#Region "PropertyBag"
    ''' <summary>
    ''' Plain data describing a button before it exists. AddToSubMenu copies each field onto a new
    ''' command bar button. As a structure, unset fields default to False, 0 or Nothing, so a button
    ''' given only a Caption has no action, face or group break.
    ''' </summary>
    Private Structure MenuCommandBarButton

        ''' <summary>
        '''     Should the button have a horizontal group break above it?
        ''' </summary>
        Dim BeginGroup As Boolean
        Dim Caption As String
        Dim Enabled As Boolean
        Dim FaceId As Integer
        ''' <summary>
        ''' Name of the macro Excel runs when the button is clicked.
        ''' </summary>
        Dim OnAction As String
        Dim Tag As String
        ''' <summary>
        ''' String exposed to the macro through the button's Parameter property. Drill-down and
        ''' compare buttons store their overall drill-down index here.
        ''' </summary>
        Dim Parameter As String

    End Structure

#End Region

End Class
End Namespace
