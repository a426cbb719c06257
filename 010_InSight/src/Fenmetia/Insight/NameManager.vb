' Builds and manages the worksheet defined names that store one object's settings, each named
' "xdif" plus the object's unique id plus a suffix, sometimes followed by a two-digit index.
' Constructors fix the unique id and bind an application, and a worksheet when one is known;
' otherwise the Worksheet property finds the sheet from the id on first use. Filter items are
' stored as four parallel indexed names per item. SaveFilterItems deletes the old names and writes
' new ones, and GetFilterItems reads the four lists back, evaluates each stored value and rebuilds
' the items against a database model. A few shared names carry no id and hold workbook-wide
' settings.
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Imports XlInterop = Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Conversion
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Caching
Imports Fenmetia.Insight.Serialization
Imports Fenmetia.Insight.Workflow.XDIF
Imports GDC = Fenmetia.Insight.Conversion
Imports Fenmetia.Insight.Configuration.SQL
Imports Polly

Namespace Fenmetia.Insight
Partial Public Class NameManager
    Implements IDisposable

#Region "Private Constants - Filter Item Suffixes"
    ''' <summary>
    ''' Filter-item suffixes already begin with an underscore, so filter names join the id and
    ''' suffix directly: with id "42" the first column name is "xdif42_FilterColumnNameItem01".
    ''' </summary>
    Private Const _FilterItemColumnNameSuffix As String = "_FilterColumnNameItem"
    Private Const _FilterItemAliasSuffix As String = "_FilterAliasItem"
    Private Const _FilterItemPathSuffix As String = "_FilterPathItem"
    Private Const _FilterItemFilterTypeSuffix As String = "_FilterTypeItem"
#End Region

#Region "Constants"
    Public Const PARAM As String = "REP7P"
    Public Const _automationModeSuffix As String = "AutomationMode"
    Private Const _automationRangeSuffix As String = "AutomationRange"
    Private Const _sheetToAutomateSuffix As String = "SheetToAutomate"
    Private Const _automationTypeSuffix As String = "AutomationType"
    Private Const _automationOutputNameSuffix As String = "AutomationOutputName"
    Public Const AutomationEmailFromAddressName As String = "xdif_AutomationEmailFrom"
    Public Const AutomationEmailSubjectName As String = "xdif_AutomationEmailSubject"
    Public Const AutomationEmailBodyName As String = "xdif_AutomationEmailBody"
    Public Const AutomationDropModeName As String = "xdif_AutomationDropFormulas"
    Public Const AutomationSuprressName As String = "xdif_AutomationSuppressZeros"
    Public Const AutomationCreateFolderStructureName As String = "xdif_AutomationCreateFolderStructure"
    Public Const AutomationProtectionName As String = "xdif_AutomationProtection"
    Public Const AutomationPasswordName As String = "xdif_AutomationPassword"
    Public Const AutomationIgnoreHiddenRowsName As String = "xdif_AutomationIgnoreHiddenRows"
    Public Const AutomationRefreshLockedCells As String = "AutomationRefreshLockedCells"
    Private Const VersionNumberName As String = "VersionNumber"
    Private Const _chartSortCode As String = "chartSortCode"
    Private Const _chartHighlightSeriesNameSuffix As String = "chartHighlightSeriesName"
    Private Const _chartHighlightColourSuffix As String = "ChartHighlightColour"
    Private Const _chartHighlightRangeSuffix As String = "ChartHighlightRange"
    Private Const _chartSeriesNameSuffix As String = "ChartSeriesName"
    Private Const _chartHiddenItemRangeSuffix As String = "ChartHiddenItemRange"
    Private Const _chartItemRangeSuffix As String = "ChartItemRange"
    Private Const _chartQuantityRangeSuffix As String = "ChartQuantityRange"
    Private Const _chartPriceRangeSuffix As String = "ChartPriceRange"
    Private Const _chartHasQuartilesSuffix As String = "ChartQuartiles"
    Private Const _chartShowLabelsSuffix As String = "ChartShowLabels"
    Private Const _chartSeriesColourSuffix As String = "ChartSeriesColour"
    Private Const _chartTitleSuffix As String = "ChartTitle"
    Private Const _chartVersionSuffix As String = "ChartVersion"
    Public Const COLLAPSERANGE As String = "REP7CR"
    Public Const COLLAPSEEXTENDEDROW As String = "REP7CER"
    Public Const COLLAPSEEXTENDEDCOLUMN As String = "REP7CEC"
    Public Const COLLAPSEUSEEXTENDED As String = "REP7EXTRANGE"
    Public Const SUPPRESSIONONTRIGGERS As String = "SuppressionOnTriggers"
    Public Const SUPPRESSIONTRIGGER As String = "SuppressionTrigger"
    Public Const SUPPRESSIONREFRESH As String = "SuppressionRefresh"
    Public Const SUPPRESSIONEXCLUDE As String = "SuppressionExclude"
    Public Const SUPPRESSROW As String = "SuppressRows"
    Public Const SUPPRESSCOL As String = "SuppressColumns"
    Public Const SuppressPRESSED As String = "SuppressPressed"
    ''' <summary>
    ''' Every instance and shared name in this class begins with this prefix; DeleteFilterItemNames
    ''' matches on it followed by UniqueId and "_".
    ''' </summary>
    Public Const XDIFPrefix As String = "xdif"
    Public Const MaxXDIFName As String = "xdif99999999999999999"
    Public Const ObjectTypeSuffix As String = "ObjectType"
    Friend Const SourceObjectSuffix As String = "SourceObject"
    Private Const _stringPartSuffix As String = "_strPart"
    Private Const _objectTypeSuffix As String = "ObjectType"
    Private Const _destinationRangeSuffix As String = "DestinationRange"
    Private Const _userValuesSuffix As String = "UserValue"
    Private Const _parameterNamesSuffix As String = "ParameterName"
    Private Const _resolvedUserValuesSuffix As String = "ResolvedUserValue"
    Private Const _resultValuesSuffix As String = "ResultValues"
    Private Const _showColumnHeadersSuffix As String = "ShowColumnHeaders"
    Private Const _isDrilldownSuffix As String = "IsDrillDown"
    Private Const _validationListSuffix As String = "ValidationList"
    Private Const _validationListNoSuffix As String = "validationListNo"
    Private Const _applyDefaultTableStyle As String = "ApplyDefaultTableStyle"
    Private Const _columnHashCodeSuffix As String = "ColumnHashCode"
    Private Const _aboveLeftSuffix As String = "AboveLeft"
    Private Const _aboveLeftCellsSuffix As String = "AboveLeftCells"
    Private Const _belowRightSuffix As String = "BelowRight"
    Private Const _belowRightCellsSuffix As String = "BelowRightCells"
    Private Const _distinctValuesSuffix As String = "DistinctValues"
    Private Const _autoformatSuffix As String = "Autofit"
    Private Const _autoFilterSuffix As String = "AutoFilter"
    Private Const _dataRowCountSuffix As String = "_dataRowCount"
    Private Const _userDefinedNameSuffix As String = "_userDefinedName"
    Private Const _pivotTableRange As String = "PivotTableRange"
    Private Const _planeSuffix As String = "Plane"
    ''' <summary>
    ''' These protected constants are joined to the prefix with "_" and no id, which gives names
    ''' such as "xdif_RefreshOnOpen".
    ''' </summary>
    Protected Const _activateOnOpen As String = "ActivateOnOpen"
    Protected Const _refreshOnOpen As String = "RefreshOnOpen"
    Protected Const _refreshWorkbookMode As String = "RefreshWorkbookMode"
    Protected Const _refreshCellsMode As String = "RefreshCellsMode"
    Protected Const _refreshWorkbookStaleDataTime As String = "RefreshWorkbookStaleDataTime"
    Protected Const _refreshWorkbookStaleDataTimeUnits As String = "RefreshWorkbookStaleDataTimeUnits"
    Protected Const _refreshWorkbookPrompt As String = "RefreshWorkbookPrompt"
    Protected Const _refreshCellsStaleDataTime As String = "RefreshCellsStaleDataTime"
    Protected Const _refreshCellsStaleDataTimeUnits As String = "RefreshCellsStaleDataTimeUnits"
    Protected Const _refreshIncludeLists As String = "RefreshIncludeLists"
    ''' <summary>
    ''' The budget range names are complete names, used as they stand with no id added.
    ''' </summary>
    Protected Const _nominalRangeName As String = "xdif_BudRangeNominal"
    Protected Const _accountRangeName As String = "xdif_BudRangeAccount"
    Protected Const _nomAccountSettingName As String = "xdif_BudRangeNomAcc"
    Protected Const _periodRangeName As String = "xdif_BudRangePeriod"
    Protected Const _budgetRangeName As String = "xdif_BudRangeBudget"
    Protected Const _nomLengthName As String = "xdif_BudRangeNomLength"
    Protected Const _accLengthName As String = "xdif_BudRangeAccLength"
    Public Const NotSetString As String = "Not Set"
    Public Const MaxNameLength As Integer = 252
    Public Const MaxFormulaLength As Integer = 2048
    Public Const MaxOverallNameLength As Integer = 20000
    ''' <summary>
    ''' Each default refresh interval pairs a count with a unit: 15 minutes for the workbook and 1
    ''' hour for cells.
    ''' </summary>
    Private Const DEFAULT_REFRESHWB_TIME As Integer = 15
    Private Const DEFAULT_REFRESHWB_TIME_UNIT As TimeUnit = TimeUnit.Minute
    Private Const DEFAULT_REFRESHCELLS_TIME As Integer = 1
    Private Const DEFAULT_REFRESHCELLS_TIME_UNIT As TimeUnit = TimeUnit.Hour
    Private Const BADREF As String = "#REF!"
    ''' <summary>
    ''' The pattern matches Excel error tokens of the form "#", word characters, "!", such as
    ''' "#REF!". Tokens that end differently, such as "#N/A", do not match.
    ''' </summary>
    Private Const xlErrorRegex As String = "#\w+!"
    ''' <summary>
    ''' Select-item suffixes, like the filter ones, carry their own leading underscore; all ten are
    ''' also gathered into selectItemSuffixes.
    ''' </summary>
    Private Const _selectItemAliasSuffix As String = "_SelectAliasItem"
    Private Const _selectItemColumnNameSuffix As String = "_SelectColumnNameItem"
    Private Const _selectItemColumnFormulaSuffix As String = "_SelectColumnFormulaItem"
    Private Const _selectItemDBAggregateSuffix As String = "_SelectItemDBAggregate"
    Private Const _selectItemFormatStringSuffix As String = "_SelectFormatStringItem"
    Private Const _selectItemGroupSuffix As String = "_SelectGroupItem"
    Private Const _selectItemPathSuffix As String = "_SelectPathItem"
    Private Const _selectItemTypeSuffix As String = "_SelectItemType"
    Private Const _selectItemRangeSuffix As String = "_SelectItemRange"
    Private Const _selectItemVisibleSuffix As String = "_SelectVisibleItem"
    ''' <summary>
    ''' Sort-item suffixes follow the same underscore-led pattern.
    ''' </summary>
    Private Const _SortItemColumnNameSuffix As String = "_SortColumnNameItem"
    Private Const _SortItemAliasSuffix As String = "_SortAliasItem"
    Private Const _SortItemPathSuffix As String = "_SortPathItem"
    Private Const _sortItemOrderBySuffix As String = "_SortOrderByItem"
#End Region

#Region "Filter Item"
    ''' <summary>
    ''' The indexed form appends a padded index: 1 gives "...Item01" and 12 gives "...Item12". Index
    ''' 100 gives "...Item100", because "00" only pads and never truncates.
    ''' </summary>
    Private ReadOnly Property FilterItemColumnName(ByVal index As Integer) As String
        Get
            Return Me.FilterItemColumnName & index.ToString("00")
        End Get
    End Property
    ''' <summary>
    ''' This is the base name without an index; the NameIs* checks match it by substring, so every
    ''' indexed variant is found.
    ''' </summary>
    Private ReadOnly Property FilterItemColumnName() As String
        Get
            Return XDIFPrefix & _uniqueId & _FilterItemColumnNameSuffix
        End Get
    End Property
    Private ReadOnly Property FilterItemAlias(ByVal index As Integer) As String
        Get
            Return Me.FilterItemAlias & index.ToString("00")
        End Get
    End Property
    Private ReadOnly Property FilterItemAlias() As String
        Get
            Return XDIFPrefix & _uniqueId & _FilterItemAliasSuffix
        End Get
    End Property
    Private ReadOnly Property FilterItemPathName(ByVal index As Integer) As String
        Get
            Return Me.FilterItemPathName & index.ToString("00")
        End Get
    End Property
    Private ReadOnly Property FilterItemPathName() As String
        Get
            Return XDIFPrefix & _uniqueId & _FilterItemPathSuffix
        End Get
    End Property
    Private ReadOnly Property FilterItemFilterTypeName(ByVal index As Integer) As String
        Get
            Return Me.FilterItemFilterTypeName & index.ToString("00")
        End Get
    End Property
    Private ReadOnly Property FilterItemFilterTypeName() As String
        Get
            Return XDIFPrefix & _uniqueId & _FilterItemFilterTypeSuffix
        End Get
    End Property
    ''' <summary>
    ''' Replaces the sheet's filter names. The old names are deleted first, so a shorter list leaves
    ''' no leftover higher indexes. Each item then writes four names that share one 1-based index;
    ''' two items give indexes 01 and 02, for eight names in all.
    ''' </summary>
    Public Sub SaveFilterItems(ByVal FilterItems As IEnumerable(Of FilterItem))
        DeleteFilterItemNames()
        With FilterItems
            ' Count and ElementAtOrDefault may each enumerate the input again, so the sequence
            ' must yield the same items in the same order every time.
            Dim count As Integer = .Count
            For i As Integer = 1 To count
                Dim filterItem As FilterItem = .ElementAtOrDefault(i - 1)
                With Worksheet.Names
                    ' The column name, alias, table path string and filter operation are stored as
                    ' four separate names; GetFilterItems pairs them again only by position.
                    .Add(FilterItemColumnName(i), filterItem.Column.Name, DataObject.ForceShowNames)
                    .Add(FilterItemAlias(i), filterItem.ColumnAlias, DataObject.ForceShowNames)
                    .Add(FilterItemPathName(i), filterItem.TablePathStr, DataObject.ForceShowNames)
                    .Add(FilterItemFilterTypeName(i), filterItem.FilterOperation, DataObject.ForceShowNames)
                End With
            Next
        End With
    End Sub
    ''' <summary>
    ''' Rebuilds filter items from the sheet names. The four value lists are read separately and
    ''' joined by position i, and the loop count comes from the column names alone. A shorter alias,
    ''' path or type list therefore yields Nothing for the missing entries.
    ''' </summary>
    Public Function GetFilterItems(ByVal connection As Connection) As FilterItemCollection
        If connection Is Nothing Then
            Throw New ArgumentException("Connection can not be null", "connection")
        End If
        Dim model As DBModel = connection.GetDBModel()
        Dim result As New FilterItemCollection
        ' One LazyNamesCollection is shared by all four reads below.
        Dim names As New LazyNamesCollection(Worksheet.Names)
        Dim aliases As IEnumerable(Of String) = GetFilterItemAliases(names)
        Dim columnNames As IEnumerable(Of String) = GetFilterItemColumnNames(names)
        Dim paths As IEnumerable(Of String) = GetFilterItemPaths(names)
        Dim filterTypes As IEnumerable(Of String) = GetFilterItemFilterTypes(names)
        For i As Integer = 0 To columnNames.Count - 1
            Dim tables As New List(Of DBTable)
            ' The stored path string is parsed against the model's default schema into the
            ' sequence of tables it passes through.
            Dim pathItems As IEnumerable(Of PathItem) = PathItemCollection.Parse(paths.ElementAtOrDefault(i), model.DefaultSchema)
            Dim columnName As String = columnNames.ElementAtOrDefault(i)
            Dim columnAlias As String = aliases.ElementAtOrDefault(i)
            For Each pathItem As PathItem In pathItems
                ' Each path segment is resolved to a model table. When the model has none, a table
                ' is created under that name holding only this column, so the item can still be
                ' built.
                Dim table As DBTable = model.GetTable(pathItem.Schema, pathItem.TableName, pathItem.AliasName)
                If table Is Nothing Then
                    table = model.CreateDBTable(pathItem.TableName, New String() {columnName})
                End If
                tables.Add(table)
            Next
            ' The column comes from the last table in the path, so the path must parse to at least
            ' one item; Last throws on an empty list.
            Dim column As DBColumn = tables.Last().GetColumn(columnName, columnAlias)
            Dim filterType As String = filterTypes.ElementAtOrDefault(i)
            Dim item As New FilterItem(column, tables, filterType)
            result.Add(item)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Removes every filter name belonging to this object. The loop runs backwards so that deleting
    ''' a name does not shift entries not yet visited.
    ''' </summary>
    Public Sub DeleteFilterItemNames()
        If Worksheet IsNot Nothing Then
            For i As Integer = Worksheet.Names.Count - 1 To 0 Step -1
                With Worksheet.Names(i)
                    Dim value As String = .Name
                    ' Matching is by substring on both the id and the suffix, not by exact name.
                    ' Any name that contains this prefixed UniqueId and one of the four filter suffixes is
                    ' deleted, whatever its index.
                    If value.Contains(XDIFPrefix & UniqueId & "_") AndAlso
                        (value.Contains(_FilterItemColumnNameSuffix) _
                        Or value.Contains(_FilterItemFilterTypeSuffix) _
                        Or value.Contains(_FilterItemPathSuffix) _
                        Or value.Contains(_FilterItemAliasSuffix)) Then
                        .Delete()
                    End If
                End With
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each matching name holds its value as a formula; Application.Evaluate turns it back into the
    ''' stored value, and ToString gives its string form.
    ''' </summary>
    Private Function GetFilterItemColumnNames(ByVal names As LazyNamesCollection) As IEnumerable(Of String)
        Dim result As New List(Of String)
        For Each name As XlInterop.IName In GetFilterItemColumnNameNames(names)
            Dim value As Object = Application.Evaluate(name.Value)
            result.Add(value.ToString())
        Next
        Return result
    End Function
    ''' <summary>
    ''' Results follow the enumeration order of the names collection. The Worksheet check gives an
    ''' empty list when no sheet can be resolved.
    ''' </summary>
    Private Function GetFilterItemColumnNameNames(ByVal names As LazyNamesCollection) As IEnumerable(Of XlInterop.IName)
        Dim result As New List(Of XlInterop.IName)
        If Worksheet IsNot Nothing Then
            For Each name As XlInterop.IName In names
                If NameIsFilterItemColumnName(name) Then
                    result.Add(name)
                End If
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' A substring match on the base name catches every index. Names that also contain the
    ''' "UserValue" marker are excluded; And evaluates both sides.
    ''' </summary>
    Private Function NameIsFilterItemColumnName(ByVal name As XlInterop.IName) As Boolean
        Return name.Name.Contains(FilterItemColumnName) And Not name.Name.Contains(SelectItemUserValueName)
    End Function
    ''' <summary>
    ''' This public overload wraps the sheet's live names in a new LazyNamesCollection.
    ''' </summary>
    Public Function GetFilterItemAliases() As IList(Of String)
        Return GetFilterItemAliases(New LazyNamesCollection(Worksheet.Names))
    End Function
    Friend Function GetFilterItemAliases(ByVal names As LazyNamesCollection) As IList(Of String)
        Dim result As New List(Of String)
        For Each name As XlInterop.IName In GetFilterItemAliasNames(names)
            Dim value As Object = Application.Evaluate(name.Value)
            result.Add(value.ToString())
        Next
        Return result
    End Function
    Private Function GetFilterItemAliasNames(ByVal names As LazyNamesCollection) As IEnumerable(Of XlInterop.IName)
        Dim result As New List(Of XlInterop.IName)
        If Worksheet IsNot Nothing Then
            For Each name As XlInterop.IName In names
                If NameIsFilterItemAlias(name) Then
                    result.Add(name)
                End If
            Next
        End If
        Return result
    End Function
    Private Function NameIsFilterItemAlias(ByVal name As XlInterop.IName) As Boolean
        Return name.Name.Contains(FilterItemAlias) And Not name.Name.Contains(SelectItemUserValueName)
    End Function
    ''' <summary>
    ''' Values come back in the order the path names are enumerated, and GetFilterItems relies on
    ''' that order to line them up with the other three lists.
    ''' </summary>
    Friend Function GetFilterItemPaths(ByVal names As LazyNamesCollection) As IEnumerable(Of String)
        Dim result As New List(Of String)
        For Each name As XlInterop.IName In GetFilterItemPathNames(names)
            Dim value As Object = Application.Evaluate(name.Value)
            result.Add(value.ToString())
        Next
        Return result
    End Function
    Private Function GetFilterItemPathNames(ByVal names As LazyNamesCollection) As IEnumerable(Of XlInterop.IName)
        Dim result As New List(Of XlInterop.IName)
        If Worksheet IsNot Nothing Then
            For Each name As XlInterop.IName In names
                If NameIsFilterItemPath(name) Then
                    result.Add(name)
                End If
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' This check matches any name containing the base path name, with no exclusion of the
    ''' user-value marker.
    ''' </summary>
    Private Function NameIsFilterItemPath(ByVal name As XlInterop.IName) As Boolean
        Return name.Name.Contains(FilterItemPathName)
    End Function
    ''' <summary>
    ''' The same evaluate-and-stringify step as the other readers, applied to the filter-type names.
    ''' </summary>
    Private Function GetFilterItemFilterTypes(ByVal names As LazyNamesCollection) As IEnumerable(Of String)
        Dim result As New List(Of String)
        For Each name As XlInterop.IName In GetFilterItemFilterTypeNames(names)
            Dim value As Object = Application.Evaluate(name.Value)
            result.Add(value.ToString())
        Next
        Return result
    End Function
    Private Function GetFilterItemFilterTypeNames(ByVal names As LazyNamesCollection) As IEnumerable(Of XlInterop.IName)
        Dim result As New List(Of XlInterop.IName)
        If Worksheet IsNot Nothing Then
            For Each name As XlInterop.IName In names
                If NameIsFilterItemFilterType(name) Then
                    result.Add(name)
                End If
            Next
        End If
        Return result
    End Function
    Private Function NameIsFilterItemFilterType(ByVal name As XlInterop.IName) As Boolean
        Return name.Name.Contains(FilterItemFilterTypeName) And Not name.Name.Contains(SelectItemUserValueName)
    End Function
#End Region

#Region "Fields"
    ''' <summary>
    ''' Set once at construction. Every instance name embeds it, so two managers with the same id
    ''' read and write the same names.
    ''' </summary>
    Private ReadOnly _uniqueId As String
    ''' <summary>
    ''' Filled by the worksheet constructors or the Friend setter; otherwise it is looked up on
    ''' first access of Worksheet.
    ''' </summary>
    Private _worksheet As XlInterop.IWorksheet
    Private _application As XlInterop.IApplication
    ''' <summary>
    ''' Set only by the constructor that takes an INames.
    ''' </summary>
    Private _names As XlInterop.INames
    Private _longStringNames As List(Of XlInterop.IName)

    Private _sourceObject As XDIFObjectBase = Nothing
    Private disposedValue As Boolean
    ''' <summary>
    ''' Gathers all ten select-item suffixes into one array.
    ''' </summary>
    Private selectItemSuffixes As String() = {_selectItemAliasSuffix, _selectItemColumnNameSuffix, _selectItemColumnFormulaSuffix, _selectItemDBAggregateSuffix, _selectItemFormatStringSuffix, _selectItemGroupSuffix, _selectItemPathSuffix, _selectItemTypeSuffix, _selectItemRangeSuffix, _selectItemVisibleSuffix}
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The base constructor binds only the id and application; the worksheet is left to the lazy
    ''' lookup.
    ''' </summary>
    Public Sub New(ByVal uniqueId As String, _
                   ByVal application As XlInterop.IApplication)
        _uniqueId = uniqueId
        _application = application
    End Sub

    ''' <summary>
    ''' Takes the application from the worksheet, then stores the worksheet itself.
    ''' </summary>
    Public Sub New(ByVal uniqueId As String, _
                   ByVal worksheet As XlInterop.IWorksheet)
        Me.New(uniqueId, worksheet.Application)
        _worksheet = worksheet
    End Sub

    ''' <summary>
    ''' Derives the id from the destination name found for target, and binds target's sheet.
    ''' </summary>
    Public Sub New(ByVal target As XlInterop.IRange)
        Me.New(GetUniqueId(GetDestinationName(target).Name), target.Worksheet)
    End Sub

    ''' <summary>
    ''' The name's Parent is cast to a worksheet for the chained constructor; a name whose parent is
    ''' not a worksheet is not accepted here.
    ''' </summary>
    Public Sub New(ByVal target As XlInterop.IName)
        Me.New(target, CType(target.Parent, XlInterop.IWorksheet))
        If TypeOf (target.Parent) IsNot XlInterop.IWorksheet Then Throw New ArgumentException("Name '" & target.Name & "' must be a worksheet name.")
    End Sub

    ''' <summary>
    ''' Same as the name-only constructor, but also keeps the given names collection.
    ''' </summary>
    Public Sub New(ByVal target As XlInterop.IName, _
                   ByVal names As XlInterop.INames)
        Me.New(target)
        _names = names
    End Sub

    ''' <summary>
    ''' GetUniqueId extracts the id from the name's text; the sheet passed in is bound directly.
    ''' </summary>
    Public Sub New(ByVal target As XlInterop.IName, _
                   ByVal worksheet As XlInterop.IWorksheet)
        Me.New(GetUniqueId(target.Name), worksheet)
    End Sub


#End Region

#Region "Name Characteristics"
#Region "Fixed Characteristics"
    ''' <summary>
    ''' Shared by all instances. The property returns this same list, so any caller that adds to it
    ''' changes it for everyone.
    ''' </summary>
    Private Shared ReadOnly _fixedDestinationRangeNames As New List(Of String)
    Public Shared ReadOnly Property FixedDestinationRangeNames() As IList(Of String)
        Get
            Return _fixedDestinationRangeNames
        End Get
    End Property
    Public ReadOnly Property UniqueId() As String
        Get
            Return _uniqueId
        End Get
    End Property
    ''' <summary>
    ''' While no sheet is known, the getter tries to find one by UniqueId on each call and may still
    ''' return Nothing; callers such as DeleteFilterItemNames check for that.
    ''' </summary>
    Public Property Worksheet() As XlInterop.IWorksheet
        Get
            If _worksheet Is Nothing Then TryFindWorksheet(UniqueId, _worksheet)
            Return _worksheet
        End Get
        Friend Set(ByVal value As XlInterop.IWorksheet)
            _worksheet = value
        End Set
    End Property
    Public Property Application() As XlInterop.IApplication
        Get
            Return _application
        End Get
        Set(ByVal value As XlInterop.IApplication)
            _application = value
        End Set
    End Property
    ''' <summary>
    ''' Chart names are written as literals. Each one equals "xdif", the id, "_" and the matching
    ''' chart suffix constant, for example "xdif42_ChartVersion".
    ''' </summary>
    Public ReadOnly Property ChartVersionName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartVersion"
        End Get
    End Property
    Public ReadOnly Property ChartHiddenItemRangeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartHiddenItemRange"
        End Get
    End Property
    Public ReadOnly Property ChartItemRangeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartItemRange"
        End Get
    End Property
    Public ReadOnly Property ChartHighlightSeriesNameName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_chartHighlightSeriesName"
        End Get
    End Property
    Public ReadOnly Property ChartSeriesNameName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartSeriesName"
        End Get
    End Property
    Public ReadOnly Property ChartHighlightRangeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartHighlightRange"
        End Get
    End Property
    Public ReadOnly Property ChartPriceRangeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartPriceRange"
        End Get
    End Property
    Public ReadOnly Property ChartHighlightColourName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartHighlightColour"
        End Get
    End Property
    ''' <summary>
    ''' Returns only the bare "UserValue" marker, not a full name; the filter-name checks use it to
    ''' exclude names that carry it.
    ''' </summary>
    Public ReadOnly Property SelectItemUserValueName() As String
        Get
            Return _userValuesSuffix
        End Get
    End Property
    ''' <summary>
    ''' Builds a two-level indexed name: select item 3 with value 7 gives SelectItemColumnName &amp;
    ''' "03UserValue07".
    ''' </summary>
    Public ReadOnly Property SelectItemUserValueName(ByVal selectItemIndex As Integer,
                                                     ByVal index As Integer) As String
        Get
            Return SelectItemColumnName & selectItemIndex.ToString("00") & Me.SelectItemUserValueName & index.ToString("00")
        End Get
    End Property

    Public ReadOnly Property ChartSeriesColourName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartSeriesColour"
        End Get
    End Property

    Public ReadOnly Property ChartQuantityRangeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartQuantityRange"
        End Get
    End Property

    Public ReadOnly Property ChartHasQuartilesName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartQuartiles"
        End Get
    End Property
    Public ReadOnly Property ChartShowLabelsName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartShowLabels"
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other chart names, this one keeps the lower-case constant, which gives
    ''' "xdif42_chartSortCode".
    ''' </summary>
    Public ReadOnly Property ChartSortCode() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _chartSortCode
        End Get
    End Property

    Public ReadOnly Property ChartTitleName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_ChartTitle"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The Friend names below all follow the pattern prefix, id, "_", suffix.
    ''' </summary>
    Friend ReadOnly Property AboveLeftName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _aboveLeftSuffix
        End Get
    End Property
    Friend ReadOnly Property AboveLeftCellsName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _aboveLeftCellsSuffix
        End Get
    End Property
    Friend ReadOnly Property BelowRightName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _belowRightSuffix
        End Get
    End Property
    Friend ReadOnly Property BelowRightCellsName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _belowRightCellsSuffix
        End Get
    End Property
    Friend ReadOnly Property DistinctValuesName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _distinctValuesSuffix
        End Get
    End Property
    Friend ReadOnly Property PlaneName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _planeSuffix
        End Get
    End Property

    ''' <summary>
    ''' Looks the name up by its full text among the sheet's names, so Worksheet must be resolvable.
    ''' </summary>
    Friend Function GetPlaneName() As XlInterop.IName
        Return Worksheet.Names(PlaneName)
    End Function
#End Region

#Region "ListObject Characteristics"
    Public Function GetDistinctValuesName() As XlInterop.IName
        Return Worksheet.Names(DistinctValuesName)
    End Function
#End Region

#Region "SQL Management Characteristics"
    ''' <summary>
    ''' Uses the "RefreshMode2" suffix, so the name is "xdif42_RefreshMode2".
    ''' </summary>
    Friend ReadOnly Property RefreshModeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _refreshModeSuffix
        End Get
    End Property
    ''' <summary>
    ''' With id "42" this gives "xdif42_IsDrillDown".
    ''' </summary>
    Public ReadOnly Property DrilldownSheetName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _isDrilldownSuffix
        End Get
    End Property
#End Region

#Region "General Characteristics"
    Public ReadOnly Property DestinationRangeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _destinationRangeSuffix
        End Get
    End Property

    ''' <summary>
    ''' The suffix brings its own leading underscore, so the name has two:
    ''' "xdif42__userDefinedName".
    ''' </summary>
    Public ReadOnly Property UserDefinedNameName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _userDefinedNameSuffix
        End Get
    End Property

    Public ReadOnly Property ObjectTypeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _objectTypeSuffix
        End Get
    End Property

    Public ReadOnly Property SourceObjectName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & SourceObjectSuffix
        End Get
    End Property

    Public ReadOnly Property ResultValuesName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _resultValuesSuffix
        End Get
    End Property
    ''' <summary>
    ''' With id "42" and index 4 this gives "xdif42_ResultValues04"; the property without an index
    ''' gives the same text without the digits.
    ''' </summary>
    Public ReadOnly Property ResultValuesName(ByVal index As Integer) As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _resultValuesSuffix & index.ToString("00")
        End Get
    End Property

    Protected ReadOnly Property UserValuesName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _userValuesSuffix
        End Get
    End Property
    ''' <summary>
    ''' The protected base plus a two-digit index, for example "xdif42_UserValue05".
    ''' </summary>
    Public ReadOnly Property UserValuesName(ByVal index As Integer) As String
        Get
            Return Me.UserValuesName & index.ToString("00")
        End Get
    End Property

    Protected ReadOnly Property ParameterNamesName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _parameterNamesSuffix
        End Get
    End Property
    Public ReadOnly Property ParameterNamesName(ByVal index As Integer) As String
        Get
            Return Me.ParameterNamesName & index.ToString("00")
        End Get
    End Property

    Protected ReadOnly Property ResolvedUserValuesName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _resolvedUserValuesSuffix
        End Get
    End Property
    Friend ReadOnly Property ResolvedUserValuesName(ByVal index As Integer) As String
        Get
            Return Me.ResolvedUserValuesName & index.ToString("00")
        End Get
    End Property

    ''' <summary>
    ''' The suffix is "Autofit", so the name is "xdif42_Autofit".
    ''' </summary>
    Friend ReadOnly Property AutoFormat() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _autoformatSuffix
        End Get
    End Property

    Friend ReadOnly Property AutoFilter() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _autoFilterSuffix
        End Get
    End Property

    Friend ReadOnly Property ShowColumnHeaders() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _showColumnHeadersSuffix
        End Get
    End Property
    Friend ReadOnly Property ColumnHashCodeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _columnHashCodeSuffix
        End Get
    End Property
    Public ReadOnly Property ValidationListName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _validationListSuffix
        End Get
    End Property
    Public ReadOnly Property ValidationListNumberName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _validationListNoSuffix
        End Get
    End Property
    Public ReadOnly Property ApplyDefaultTableStyleName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _applyDefaultTableStyle
        End Get
    End Property
    Public ReadOnly Property PivotTableRangeName() As String
        Get
            Return XDIFPrefix & _uniqueId & "_" & _pivotTableRange
        End Get
    End Property
#End Region

#Region "Global Characteristics"
    ''' <summary>
    ''' Both properties delegate to the overloads that take an id, passing this instance's UniqueId.
    ''' </summary>
    Public ReadOnly Property ValidationListRangeName() As String
        Get
            Return ValidationListRangeName(UniqueId)
        End Get
    End Property
    Public ReadOnly Property DataRowCountName() As String
        Get
            Return DataRowCountName(UniqueId)
        End Get
    End Property
    ''' <summary>
    ''' A shared name with no id, so every instance gets the same text, "xdif_AutomationRange".
    ''' </summary>
    Public Shared ReadOnly Property AutomationRange() As String
        Get
            Return XDIFPrefix & "_" & _automationRangeSuffix
        End Get
    End Property
#End Region

#Region "Protected Types"
    Private Const _refreshModeSuffix As String = "RefreshMode2"
    ''' <summary>
    ''' These shared names carry no id either, so every instance resolves to the same text, for
    ''' example "xdif_ActivateOnOpen".
    ''' </summary>
    Protected Shared ReadOnly Property ActivateOnOpenName As String
        Get
            Return XDIFPrefix & "_" & _activateOnOpen
        End Get
    End Property
    Protected Shared ReadOnly Property RefreshIncludeListsName As String
        Get
            Return XDIFPrefix & "_" & _refreshIncludeLists
        End Get
    End Property

    Protected Shared ReadOnly Property RefreshOnOpenName As String
        Get
            Return XDIFPrefix & "_" & _refreshOnOpen
        End Get
    End Property

    Protected Shared ReadOnly Property RefreshWorkbookModeName As String
        Get
            Return XDIFPrefix & "_" & _refreshWorkbookMode
        End Get
    End Property
    Private Const _refreshOnWorkbookSuffix As String = "RefreshOnWorkbook"
    Private Const _refreshOnSourceParameterSuffix As String = "RefreshOnSourceParam"
#End Region
End Class
End Namespace
