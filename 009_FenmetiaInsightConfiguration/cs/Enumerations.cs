// Enumerations of Fenmetia.Insight.Configuration that the configuration files, this library and the
// parts using it name, but that the first commit did not hold. Where the callers spell one member
// in two ways, the second spelling is an alias of the first.
namespace Fenmetia.Insight.Configuration
{
    /// <summary>The kind of an Insight object (list, table, pivot, function ...).</summary>
    public enum XDIFObjectType
    {
        Undefined = 0, NotSet = Undefined, None = Undefined, Unknown = Undefined,
        Function, UDF = Function, Argument, Variable, Reference, Util,
        List, xlList = List, DataList, List_DataList = DataList, VerticalList, HeaderRowList = VerticalList, xmacTable = VerticalList, HorizontalList, HeaderColumnList = HorizontalList, xdHorizontal = HorizontalList,
        KeyList, SortedList, EmptyList, CustomList, DirectList, ListEvent,
        Table, DataTable, List_DataTable = DataTable, DisplayTable, CustomTable,
        PivotTable, Pivot = PivotTable, List_Pivot = PivotTable, PivotChild, PivotConnect, PivotFields,
        PivotTableOutput, PivotTableOutputBase, FlattenedPivotTable, TabularPivotTable = FlattenedPivotTable, TabularPivot = FlattenedPivotTable, CubeTable = FlattenedPivotTable, List_PivotCube = FlattenedPivotTable,
        CrossTab, Hierarchy,
        ValidationList, Validation = ValidationList, List_Validation = ValidationList, FieldChooser = ValidationList, DataValidation,
        Drilldown, Visualisation, CustomVisualisation, Popup, Command, Filter, Block,
        Column, Row, Data, DataColumnRange, DataRow, DataSource, Datadump,
        ArrayInput, DestinationArrayInput, DestinationRowInput, RowInput,
        DirectQuery, StoredProcedure, TableValuedFunction,
        GoalSeekOutput, SolverOutput, SpreadProfiler, TurningPoint,
    }

    public enum HorizontalAlign { Default = 0, NoStyle = Default, None = Default, General, Left, Center, Right, Fill, Justify, Distributed }

    public enum VerticalAlign { Default = 0, NoStyle = Default, None = Default, Top, Center, Bottom, Distributed }

    /// <summary>Client (Excel) side aggregate of a function's values.</summary>
    public enum Aggregate { None = 0, Agg_None = None, Agg_Sum, Agg_Count, Agg_Avg, Agg_Min, Agg_Max, Agg_Index }

    public enum ColumnAggregate { NoSelectedAggregate = 0, Sum, Count, Avg, Min, Max }

    public enum FooterAggregate { None = 0, Sum, Count, Average, Min, Max }

    /// <summary>How a drilldown column takes part in a compare.</summary>
    public enum CompareType { None = 0, Key, Value, Equal, Store, Compare1, CompareValue }

    public enum FunctionExecutionMode { Undefined = 0, NotSet = Undefined, SingleThreaded, MultiThreaded, Threaded = MultiThreaded, DynamicArray }

    public enum AggregationMode { Undefined = 0, Always, Before, After }

    public enum SaveLocation { Default = 0, Local, Roaming, None }

    public enum ParameterType { None = 0, Embedded, ColumnIndex, RowIndex, FullName }

    public enum PrefetchMode { None = 0, All, Similar }

    public enum VisualisationInsertSizeMode { Default = 0, Fixed, FitToRange, Original }

    public enum LicenseType { Retail = 0, Enterprise, Offline }

    public enum ClientAggregationAction { Undefined = 0, Include, Exclude, cla_Union_All }

    public enum TextType { Default = 0, Unicode, Ansi }

    public enum PassParametersAs { Default = 0, Parameter, Literal }

    public enum ListMenuType
    {
        NotSet = 0, None = NotSet, List, Column, Row, Table, SingleCell,
        InsertAsColumn, InsertAsRow, InsertAsPopup, InsertAsPivotTable, PivotTable = InsertAsPivotTable,
    }

    public enum ResultOrder { Default = 0, Ascending, Descending, None }

    public enum ModelLoadMode { NotSet = 0, None, Hidden, Full }

    public enum MenuItemType { Command = 0, SubMenu, GroupBreak }

    public enum FilePathType { Folder = 0, ZIP }

    public enum AuthenticationType { NotSet = 0, Windows, Database, Prompt }

    public enum TableSearchType { AllTables = 0, OnlyRealTables, OnlyVirtualTables }

    public enum BuildModelType { Table = 0, Wildcard }

    public enum QueryItemType { Column = 0, Value, Formula, Function = Formula, QueryColumn, SkippedColumn, SpecialColumn, CustomDBQuery, TryParse }

    /// <summary>What to do with an object's links and formulas when it is dropped from a sheet.</summary>
    public enum DropMode { None = 0, All, DropLinks, LeaveLinks, Formulas, Lock }
}
