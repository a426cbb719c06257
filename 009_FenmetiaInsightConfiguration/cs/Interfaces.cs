// Interfaces of the configuration object model. Their members are those the classes of this
// library implement (explicitly, in the first commit's files) and those their callers read.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using DataType = Fenmetia.Insight.Interfaces.Excel.DataType;

    /// <summary>What every Insight object (function, list, table, drilldown ...) carries.</summary>
    public interface IXDIFObjectBase : INamedConfigurationNode
    {
        /// <summary>
        /// ConnectionNo is a string here, whereas IConnection.ConnectionNo is an int.
        /// </summary>
        string CategoryName { get; }
        string ConnectionNo { get; }
        string Description { get; }
        string DisplayName { get; }
        string ShortDescription { get; }
        int ItemOrder { get; }
        string Visible { get; }
        /// <summary>
        /// Options is a named collection of free-form name/value nodes.
        /// </summary>
        NamedConfigurationNodeCollection<NameValueConfigurationNode> Options { get; }
        /// <summary>
        /// Parameters and the three queries are typed as concrete Info classes rather than
        /// interfaces, so callers get the serialised objects directly.
        /// </summary>
        ParameterInfo[] Parameters { get; }
        QueryInfo Query { get; }
        QueryInfo ResultQuery { get; }
        QueryInfo PrefetchQuery { get; }
        bool IsQueryEditPossible { get; }
    }

    /// <summary>
    /// IListTableBase holds the members lists and tables share: their columns and whether to show
    /// an empty text.
    /// </summary>
    public interface IListTableBase : IXDIFObjectBase
    {
        ColumnInfo[] Columns { get; }
        bool ShowEmptyText { get; }
    }

    /// <summary>
    /// Inside this namespace, the non-generic name IList refers to this interface. The generic
    /// IList&lt;IDBColumn&gt; further down still resolves to
    /// System.Collections.Generic.IList&lt;T&gt; because its arity differs.
    /// </summary>
    public interface IList : IListTableBase
    {
        string AllowQueryEditing { get; }
        /// <summary>
        /// UIColumns is kept separate from the inherited Columns.
        /// </summary>
        ColumnInfo[] UIColumns { get; }
        /// <summary>
        /// PreviousNames holds the list's earlier names.
        /// </summary>
        NamedConfigurationNodeInfo[] PreviousNames { get; }
    }

    /// <summary>
    /// TableInfo implements this interface. AutoGenerateColumns is a string there, not a bool.
    /// </summary>
    public interface ITable : IListTableBase
    {
        string AutoGenerateColumns { get; }
    }

    /// <summary>
    /// IDrilldown adds the ribbon and sheet placement members to everything a table carries.
    /// </summary>
    public interface IDrilldown : ITable
    {
        bool BeginGroup { get; }
        string Caption { get; }
        int FaceId { get; }
        string SheetName { get; }
        string TableName { get; }
    }

    public interface IFunction : IXDIFObjectBase
    {
        Aggregate ClientAggregate { get; }
        AggregationMode ClientAggregateMode { get; }
        DrilldownInfo Drilldown { get; }
        string DrilldownMenuName { get; }
        DrilldownInfo[] Drilldowns { get; }
        FunctionExecutionMode ExecutionMode { get; }
        /// <summary>
        /// ReturnDataType uses the Excel DataType imported by the alias at the top of the file.
        /// </summary>
        DataType ReturnDataType { get; }
        string ReturnIndex { get; }
        string ReturnItem { get; }
    }

    public interface IVisualisation : IXDIFObjectBase
    {
        /// <summary>
        /// The control definition is returned as an interface, unlike the concrete Info types used
        /// elsewhere.
        /// </summary>
        IControlDefinition ControlDefinition { get; }
        VisualisationInsertSizeMode InsertSizeMode { get; }
    }

    /// <summary>
    /// IParameterLookup describes an object that supplies a parameter's allowed values from a
    /// lookup table and its related tables.
    /// </summary>
    public interface IParameterLookup : IXDIFObjectBase
    {
        string AllowQueryEditing { get; }
        ColumnInfo[] Columns { get; }
        string LookupRelatedTables { get; }
        string LookupTable { get; }
        DBTableInfo[] LookupTables { get; }
        /// <summary>
        /// RestrictParameterValue is a bool.
        /// </summary>
        bool RestrictParameterValue { get; }
        ColumnInfo[] UIColumns { get; }
    }

    /// <summary>
    /// ParameterBaseInfo implements these members one for one, with the same string-typed flags.
    /// </summary>
    public interface IParameterBase : INamedConfigurationNode
    {
        string AllowMultipleValues { get; }
        string DefaultValue { get; }
        string DisplayName { get; }
        ExpressionInfo Expression { get; }
        string Required { get; }
        SaveLocation SaveLocation { get; }
        string Visible { get; }
    }

    /// <summary>
    /// IParameter extends the base parameter with type, lookup, ordering and prefetch settings.
    /// </summary>
    public interface IParameter : IParameterBase
    {
        ClientAggregationAction ClientAggregationAction { get; }
        DataType DataType { get; }
        string Description { get; }
        ParameterLookupInfo Lookup { get; }
        int ParameterOrder { get; }
        bool Prefetch { get; }
        string PrefetchItem { get; }
        PrefetchMode PrefetchMode { get; }
        string PreviewValue { get; }
        string TableTypeName { get; }
        ParameterType Type { get; }
    }

    /// <summary>
    /// ColumnInfo implements these members one for one.
    /// </summary>
    public interface IColumn : INamedConfigurationNode
    {
        string CellFormatString { get; }
        string DataField { get; }
        string HeaderText { get; }
        HorizontalAlign HorizontalAlign { get; }
        VerticalAlign VerticalAlign { get; }
        FooterAggregate FooterAggregate { get; }
        Aggregate Aggregate { get; }
        string FooterText { get; }
        int Width { get; }
        string Formula { get; }
        string Url { get; }
        string ShowFooter { get; }
        string ShowHeader { get; }
        CompareType CompareType { get; }
        int ColumnOrder { get; }
        string Visible { get; }
        bool ApplySourceFormat { get; }
    }

    /// <summary>
    /// IDBColumn describes a column of a database model table rather than of a list.
    /// </summary>
    public interface IDBColumn : INamedConfigurationNode
    {
        ColumnAggregate Aggregate { get; }
        string Alias { get; }
        string AlternativeName { get; }
        bool ApplySourceFormat { get; }
        int ColumnOrder { get; }
        /// <summary>
        /// DataType is a plain string here, not the Excel DataType enum that the alias brings in.
        /// </summary>
        string DataType { get; }
        string Description { get; }
        int DisplayWidth { get; }
        DBExpressionInfo Expression { get; }
        string FormatString { get; }
        string Formula { get; }
        string GrandTotalFormula { get; }
        HorizontalAlign HorizontalAlign { get; }
        string Url { get; }
        VerticalAlign VerticalAlign { get; }
        string Visible { get; }
    }

    /// <summary>
    /// DBColumns and DBLookupInfos are exposed as sequences rather than arrays.
    /// </summary>
    public interface IDBTable : INamedConfigurationNode
    {
        string Alias { get; }
        string AlternativeName { get; }
        /// <summary>
        /// DBColumns returns IDBColumn interfaces.
        /// </summary>
        IEnumerable<IDBColumn> DBColumns { get; }
        IEnumerable<DBLookupInfo> DBLookupInfos { get; }
        string Description { get; }
        ExpressionInfo Expression { get; }
        string Inherits { get; }
        string Schema { get; }
        string TableName { get; }
        string Visible { get; }
    }

    public interface IDBConstant : INamedConfigurationNode
    {
        QueryInfo Query { get; }
    }

    /// <summary>
    /// A model groups its tables, constants and relationships under a default schema.
    /// </summary>
    public interface IDBModel : INamedConfigurationNode
    {
        IEnumerable<IDBConstant> DBConstants { get; }
        IEnumerable<IDBTable> DBTables { get; }
        string DefaultSchema { get; }
        IEnumerable<IRelationship> Relationships { get; }
    }

    /// <summary>
    /// A relationship joins FromObjectName to ToObjectName through matching column lists.
    /// </summary>
    public interface IRelationship : INamedConfigurationNode
    {
        string DisplayName { get; }
        string FromObjectName { get; }
        string ToObjectName { get; }
        /// <summary>
        /// FromDBColumns and ToDBColumns are the generic System.Collections.Generic.IList&lt;T&gt;,
        /// not the IList interface declared above.
        /// </summary>
        IList<IDBColumn> FromDBColumns { get; }
        IList<IDBColumn> ToDBColumns { get; }
        string Type { get; }
        string Visible { get; }
    }

    /// <summary>
    /// IDataProvider groups how to load and connect a provider, the defaults it offers to
    /// connections, and its metadata filters and models.
    /// </summary>
    public interface IDataProvider : INamedConfigurationNode
    {
        string Assembly { get; }
        string AuthenticationMethod { get; }
        bool AutoLoadModel { get; }
        bool CaseSensitive { get; }
        int CommandTimeout { get; }
        string ConnectionString { get; }
        string ConnectionType { get; }
        string Database { get; }
        string DefaultAuthenticationMethod { get; }
        int DefaultCommandTimeout { get; }
        string DefaultDatabase { get; }
        string DefaultServer { get; }
        string DefaultUserName { get; }
        string Description { get; }
        string LicenseManagerAssembly { get; }
        string LicenseManagerType { get; }
        IMetaDataFilter[] MetaDataFilters { get; }
        string MetaDataProviderAssembly { get; }
        string MetaDataProviderType { get; }
        DBModelInfo[] Models { get; }
        string ParameterPrefix { get; }
        string ParameterTextQualifier { get; }
        /// <summary>
        /// Parameters is typed as ParameterBaseInfo[], the same element type that ConnectionInfo
        /// stores.
        /// </summary>
        ParameterBaseInfo[] Parameters { get; }
        PassParametersAs PassParametersAs { get; }
        IQuery ProviderQuery { get; }
        SaveLocation SaveCredentialsLocation { get; }
        string Server { get; }
        string SnippetPrefix { get; }
        string SyntaxProviderType { get; }
        TextType TextType { get; }
        string Type { get; }
        string UserName { get; }
    }

    /// <summary>
    /// ConnectionInfo implements this interface. Parameters is implemented explicitly there to
    /// adapt its array, and the password is not part of the interface.
    /// </summary>
    public interface IConnection : INamedConfigurationNode
    {
        int ConnectionNo { get; }
        string DataProviderName { get; }
        string Description { get; }
        string Server { get; }
        string Database { get; }
        string UserName { get; }
        AuthenticationType AuthenticationType { get; }
        int CommandTimeout { get; }
        IEnumerable<IParameterBase> Parameters { get; }
    }

    /// <summary>
    /// QueryInfo implements every member here. SQL and IsQueryEditPossible are computed there
    /// rather than read from the file.
    /// </summary>
    public interface IQuery : INamedConfigurationNode
    {
        string SQL { get; }
        QueryTextInfo QueryText { get; }
        string AllowQueryEditing { get; }
        string ClientFilter { get; }
        bool IsQueryEditPossible { get; }
        ParameterInfo[] Parameters { get; }
        QueryInfo[] Queries { get; }
        SnippetInfo[] Snippets { get; }
        DBTableInfo[] UsedTables { get; }
        QueryDataInfo QueryData { get; }
    }

    public interface IExpressionBase
    {
        string Text { get; }
    }

    /// <summary>
    /// IExpression adds an operator and a comparison value to the expression text.
    /// </summary>
    public interface IExpression : IExpressionBase
    {
        string Operator { get; }
        string Value { get; }
    }

    /// <summary>
    /// SubFeatures nests FeatureInfo items.
    /// </summary>
    public interface IFeature : INamedConfigurationNode
    {
        string Description { get; }
        bool IsVisible { get; }
        FeatureInfo[] SubFeatures { get; }
    }

    /// <summary>
    /// CategoryInfo implements these members.
    /// </summary>
    public interface ICategory : INamedConfigurationNode
    {
        string Description { get; }
        string[] SupportedDataProviders { get; }
        int CategoryOrder { get; }
        int GalleryColumns { get; }
        int GalleryRows { get; }
        ListMenuType VisibleListMenus { get; }
        string Visible { get; }
        bool BeginGroup { get; }
    }

    /// <summary>
    /// MenuItems nests MenuItemInfo items.
    /// </summary>
    public interface IMenuItem : INamedConfigurationNode
    {
        int Before { get; }
        string Command { get; }
        int FaceId { get; }
        string FeatureName { get; }
        string GetVisible { get; }
        MenuItemType ItemType { get; }
        MenuItemInfo[] MenuItems { get; }
    }

    /// <summary>
    /// IMessage extends the unnamed IConfigurationNode, so it declares its own Name.
    /// </summary>
    public interface IMessage : IConfigurationNode
    {
        string Name { get; }
        string Text { get; }
    }

    /// <summary>
    /// IMetaDataFilter supplies schema and object name masks plus an Exclude flag.
    /// </summary>
    public interface IMetaDataFilter : IConfigurationNode
    {
        bool Exclude { get; }
        string ObjectMask { get; }
        string SchemaMask { get; }
    }

    /// <summary>
    /// ICustomerLicense is not a configuration node. CustomerLicenseInfo implements it with two
    /// plain attributes.
    /// </summary>
    public interface ICustomerLicense
    {
        string Name { get; }
        string LicenseKey { get; }
    }

    /// <summary>
    /// ILicense covers a license's customer, expiry date, user limit and version range.
    /// </summary>
    public interface ILicense : INamedConfigurationNode
    {
        ICustomerLicense Customer { get; }
        DateTime ExpiryDate { get; }
        int MaxUserCount { get; }
        string MaxVersion { get; }
        string MinVersion { get; }
        LicenseType Type { get; }
    }
}
