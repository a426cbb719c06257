Namespace Fenmetia.Insight

    ''' <summary>
    ''' Orientation of a range or list. Horizontal (0) lays items across columns, so a row; Vertical
    ''' lays them down rows, so a column.
    ''' </summary>
    Public Enum Plane
        Horizontal = 0
        Vertical = 1
        Row = Horizontal
        Column = Vertical
    End Enum

    ''' <summary>
    ''' How a workbook or a selection of cells is refreshed (saved by name in the workbook).
    ''' </summary>
    Public Enum RefreshMode
        Full = 0
        Quick = 1
    End Enum

    ''' <summary>
    ''' Whether an Insight object refreshes with Excel (Automatic) or only on request (Manual).
    ''' </summary>
    Public Enum RefreshUpdateMode
        Manual = 0
        Automatic = 1
    End Enum

    ''' <summary>
    ''' Units of a stale-data time span.
    ''' </summary>
    Public Enum TimeUnit
        Second = 0
        Minute = 1
        Hour = 2
        Day = 3
        Month = 4
    End Enum

    ''' <summary>
    ''' Buttons of a <see cref="MessageBoxCheckBox" />.
    ''' </summary>
    Public Enum MessageBoxCheckBoxType
        OKCancel = 0
        YesNo = 1
    End Enum

    ''' <summary>
    ''' How refreshed list data is written over the destination range.
    ''' </summary>
    Public Enum UpdateMode
        Overwrite = 0
        ShiftUpDownLeftRight = 1
        EntireRowCol = 2
    End Enum

    ''' <summary>
    ''' The checks the data engine makes on a request before running it.
    ''' </summary>
    <Flags>
    Public Enum RequestValidationOptions
        None = 0
        RequiredParameters = 1
        RestrictedParameters = 2
        SupportedConnection = 4
        FormulaParametersResolved = 8
    End Enum

    ''' <summary>
    ''' What the next refresh of a list resets.
    ''' </summary>
    <Flags>
    Public Enum ListRefreshFlags
        None = 0
        NotSet = None
        ResetChoosenColumns = 1
        RemoveSubtotals = 2
    End Enum

    ''' <summary>
    ''' The form of a locked Insight formula (see RangeHelpers.GetLockedFormulaType).
    ''' </summary>
    Public Enum LockedFormulaType
        None = 0
        Old = 1
        [New] = 2
        Beta = 3
    End Enum

    ''' <summary>
    ''' How an automated sheet is written out.
    ''' </summary>
    Public Enum SheetAutomationType
        MultipleSheets = 0
        SingleSheet = 1
    End Enum

End Namespace
