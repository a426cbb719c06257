// Serialised (configuration file) classes of Fenmetia.Insight.Configuration that the first commit's
// files read but did not hold: columns, parameters, queries, tables, connections, substitutions,
// snippets, passwords, SMTP settings and the document root.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Xml.Serialization;

    /// <summary>A column of a list, table or drilldown.</summary>
    public class ColumnInfo : NamedConfigurationNode, IColumn
    {
        /// <summary>
        /// The constructor sets ColumnOrder to int.MaxValue because XmlSerializer does not apply
        /// DefaultValue on read. A column read without a ColumnOrder attribute therefore reports
        /// int.MaxValue, the highest possible value, through Order.
        /// </summary>
        public ColumnInfo()
        {
            ColumnOrder = int.MaxValue;
        }

        /// <summary>
        /// The string-typed flags below (ShowFooter, ShowHeader, Visible) stay null when their
        /// attribute is absent, which keeps "not set" apart from an explicit "false". The enum and
        /// numeric attributes instead fall back to their type's zero value.
        /// </summary>
        [XmlAttribute] public string CellFormatString { get; set; }
        [XmlAttribute] public string DataField { get; set; }
        [XmlAttribute] public string HeaderText { get; set; }
        [XmlAttribute] public HorizontalAlign HorizontalAlign { get; set; }
        [XmlAttribute] public VerticalAlign VerticalAlign { get; set; }
        [XmlAttribute] public FooterAggregate FooterAggregate { get; set; }
        [XmlAttribute] public Aggregate Aggregate { get; set; }
        [XmlAttribute] public string FooterText { get; set; }
        [XmlAttribute] public int Width { get; set; }
        [XmlAttribute] public string Formula { get; set; }
        [XmlAttribute] public string Url { get; set; }
        [XmlAttribute] public string ShowFooter { get; set; }
        [XmlAttribute] public string ShowHeader { get; set; }
        [XmlAttribute] public CompareType CompareType { get; set; }
        /// <summary>
        /// DefaultValue(int.MaxValue) matches the constructor, so XmlSerializer leaves the
        /// attribute out when the order was never set. Without it, every written column would carry
        /// ColumnOrder="2147483647".
        /// </summary>
        [XmlAttribute] [DefaultValue(int.MaxValue)] public int ColumnOrder { get; set; }
        [XmlAttribute] public string Visible { get; set; }
        [XmlAttribute] public bool ApplySourceFormat { get; set; }

        /// <summary>
        /// Exposes ColumnOrder as the base class's Order, so a column's place comes straight from
        /// its configured ColumnOrder.
        /// </summary>
        internal override int Order
        {
            get { return ColumnOrder; }
        }
    }

    /// <summary>The settings a parameter shares with a connection or data provider parameter.</summary>
    public class ParameterBaseInfo : NamedConfigurationNode, IParameterBase
    {
        /// <summary>
        /// AllowMultipleValues, Required and Visible are kept as raw strings and are not parsed
        /// here, so an absent attribute is null rather than false.
        /// </summary>
        [XmlAttribute] public string AllowMultipleValues { get; set; }
        [XmlAttribute] public string DefaultValue { get; set; }
        [XmlAttribute] public string DisplayName { get; set; }
        [XmlElement] public ExpressionInfo Expression { get; set; }
        [XmlAttribute] public string Required { get; set; }
        /// <summary>
        /// SaveLocation is an enum attribute, so when it is absent it takes the enum's zero value.
        /// </summary>
        [XmlAttribute] public SaveLocation SaveLocation { get; set; }
        [XmlAttribute] public string Visible { get; set; }
    }

    /// <summary>Serialised form of a query: its SQL text, parameters, snippets and sub-queries.</summary>
    public class QueryInfo : NamedConfigurationNode, IQuery
    {
        /// <summary>
        /// Raw text of the AllowQueryEditing attribute. IsQueryEditPossible interprets it.
        /// </summary>
        [XmlAttribute] public string AllowQueryEditing { get; set; }
        [XmlAttribute] public string Connection { get; set; }
        [XmlAttribute] public string ClientFilter { get; set; }

        /// <summary>The SQL.</summary>
        [XmlElement("QueryText")]
        public QueryTextInfo QueryText { get; set; }

        [XmlArray("Parameters"), XmlArrayItem("Parameter")] public ParameterInfo[] Parameters { get; set; }
        /// <summary>
        /// Queries holds nested QueryInfo items of this same type, so a query definition can form a
        /// tree of sub-queries to any depth.
        /// </summary>
        [XmlArray("Queries"), XmlArrayItem("Query")] public QueryInfo[] Queries { get; set; }
        [XmlArray("Snippets"), XmlArrayItem("Snippet")] public SnippetInfo[] Snippets { get; set; }
        [XmlArray("UsedTables"), XmlArrayItem("UsedTable")] public DBTableInfo[] UsedTables { get; set; }
        [XmlElement("QueryData")] public QueryDataInfo QueryData { get; set; }

        /// <summary>
        /// SQL is null when the query has no QueryText element. Otherwise it is that element's
        /// Text. XmlIgnore keeps it out of the file because it only mirrors QueryText.
        /// </summary>
        [XmlIgnore]
        public string SQL
        {
            get { return QueryText == null ? null : QueryText.Text; }
        }

        /// <summary>
        /// Editing is allowed unless AllowQueryEditing parses as false, so only an explicit false
        /// blocks it.
        /// </summary>
        [XmlIgnore]
        public bool IsQueryEditPossible
        {
            get
            {
                bool allowed;
                // bool.TryParse is case-insensitive and fails on null. For example, null gives
                // true, "yes" gives true (the parse fails), "True" gives true, and "FALSE" gives
                // false.
                return !(bool.TryParse(AllowQueryEditing, out allowed) && !allowed);
            }
        }
    }

    /// <summary>Rows a query persists with its definition.</summary>
    public class QueryDataInfo
    {
        /// <summary>
        /// Each DataRow element becomes one DataRowInfo. The array is null when the DataRows
        /// element is absent.
        /// </summary>
        [XmlArray("DataRows"), XmlArrayItem("DataRow")]
        public DataRowInfo[] DataRows { get; set; }
    }

    /// <summary>A text snippet that is put into a query when its parameter or expression asks for it.</summary>
    public class SnippetInfo : NamedConfigurationNode
    {
        /// <summary>
        /// Parameter holds the name of the parameter whose value picks the snippet text. Expression
        /// is the other selector, the one the text's ExpressionResult is matched against.
        /// </summary>
        [XmlAttribute] public string Parameter { get; set; }
        [XmlElement] public ExpressionInfo Expression { get; set; }
        /// <summary>
        /// A snippet can carry either one SnippetText element or a SnippetTexts list. Both are read
        /// and written independently.
        /// </summary>
        [XmlElement("SnippetText")] public SnippetTextInfo SnippetText { get; set; }
        [XmlArray("SnippetTexts"), XmlArrayItem("SnippetText")] public SnippetTextInfo[] SnippetTexts { get; set; }
    }

    /// <summary>
    /// One candidate text of a snippet. ExpressionResult and ParameterValue are the selectors, and
    /// the element's inner text is the text itself.
    /// </summary>
    public class SnippetTextInfo : ConfigurationNode
    {
        /// <summary>The text is chosen when the snippet's expression gives this result.</summary>
        [XmlAttribute] public string ExpressionResult { get; set; }
        /// <summary>The text is chosen when the snippet's parameter is like this value ("*" any).</summary>
        [XmlAttribute] public string ParameterValue { get; set; }
        /// <summary>
        /// XmlText maps the element's inner character content, not an attribute, onto Text.
        /// </summary>
        [XmlText] public string Text { get; set; }
    }

    /// <summary>A text put in place of a token in every query.</summary>
    public class SubstitutionInfo : ConfigurationNode
    {
        /// <summary>The text to find.</summary>
        [XmlAttribute] public string Text { get; set; }
        /// <summary>The text put in its place.</summary>
        [XmlAttribute] public string ReplaceWith { get; set; }
    }

    /// <summary>A table (a list shown as an Excel table).</summary>
    public class TableInfo : XDIFObjectBaseInfo, ITable
    {
        /// <summary>
        /// AutoGenerateColumns is an unparsed string like the other tri-state flags. ShowEmptyText
        /// is a plain bool that is false when absent.
        /// </summary>
        [XmlAttribute] public string AutoGenerateColumns { get; set; }
        [XmlAttribute] public bool ShowEmptyText { get; set; }
        [XmlArray("Columns"), XmlArrayItem("Column")] public ColumnInfo[] Columns { get; set; }
    }

    /// <summary>A category grouping objects on the ribbon.</summary>
    public class CategoryInfo : NamedConfigurationNode, ICategory
    {
        /// <summary>
        /// As with ColumnInfo, the constructor supplies the int.MaxValue default that DefaultValue
        /// only uses to omit the attribute on write.
        /// </summary>
        public CategoryInfo()
        {
            CategoryOrder = int.MaxValue;
        }

        /// <summary>
        /// Chains to the parameterless constructor so that a category created by name still gets
        /// CategoryOrder int.MaxValue.
        /// </summary>
        public CategoryInfo(string name) : this()
        {
            Name = name;
        }

        [XmlAttribute] public string Description { get; set; }
        [XmlArray("SupportedDataProviders"), XmlArrayItem("SupportedDataProvider")] public string[] SupportedDataProviders { get; set; }
        [XmlAttribute] [DefaultValue(int.MaxValue)] public int CategoryOrder { get; set; }
        /// <summary>
        /// GalleryColumns and GalleryRows are 0 when their attributes are absent.
        /// </summary>
        [XmlAttribute] public int GalleryColumns { get; set; }
        [XmlAttribute] public int GalleryRows { get; set; }
        [XmlAttribute] public ListMenuType VisibleListMenus { get; set; }
        [XmlAttribute] public string Visible { get; set; }
        /// <summary>Whether the ribbon starts a new group before the category.</summary>
        [XmlAttribute] public bool BeginGroup { get; set; }
    }

    /// <summary>A connection to a database through a data provider.</summary>
    public class ConnectionInfo : NamedConfigurationNode, IConnection
    {
        /// <summary>
        /// CommandTimeout starts at -1, matching DefaultValue(-1), so an unset timeout is read as
        /// -1 and is not written back out.
        /// </summary>
        public ConnectionInfo()
        {
            CommandTimeout = -1;
        }

        /// <summary>
        /// ConnectionNo is the connection's identity. The Name override below is derived from it.
        /// </summary>
        [XmlAttribute] public int ConnectionNo { get; set; }
        [XmlAttribute] public string DataProviderName { get; set; }
        [XmlAttribute] public string Description { get; set; }
        [XmlAttribute] public string Server { get; set; }
        [XmlAttribute] public string Database { get; set; }
        [XmlAttribute] public string UserName { get; set; }

        /// <summary>The password as stored (encrypted with Encryption.EncryptString).</summary>
        [XmlAttribute] public string Password { get; set; }
        [XmlAttribute] public AuthenticationType AuthenticationType { get; set; }
        [XmlAttribute] [DefaultValue(-1)] public int CommandTimeout { get; set; }
        [XmlAttribute] public ModelLoadMode LoadModelMode { get; set; }
        [XmlAttribute] public string AllowQueryEditing { get; set; }
        [XmlAttribute] public int MaxRecords { get; set; }
        /// <summary>
        /// Stored as a concrete array for XmlSerializer. The explicit IConnection.Parameters below
        /// hands out the same array as IEnumerable&lt;IParameterBase&gt;, including null when there
        /// are no parameters.
        /// </summary>
        [XmlArray("Parameters"), XmlArrayItem("Parameter")] public ParameterBaseInfo[] Parameters { get; set; }

        IEnumerable<IParameterBase> IConnection.Parameters
        {
            get { return Parameters; }
        }

        /// <summary>
        /// Null or empty values pass through untouched in both directions, so nothing is decrypted
        /// or encrypted for a missing password. XmlIgnore keeps the plaintext out of the file; only
        /// Password is written.
        /// </summary>
        [XmlIgnore]
        public string DecryptedPassword
        {
            get { return string.IsNullOrEmpty(Password) ? Password : Encryption.DecryptString(Password); }
            set { Password = string.IsNullOrEmpty(value) ? value : Encryption.EncryptString(value); }
        }

        /// <summary>
        /// Name mirrors ConnectionNo. Setting "12" makes ConnectionNo 12 and Name "12", while a
        /// non-numeric value such as "abc" is ignored and leaves ConnectionNo unchanged.
        /// </summary>
        [XmlAttribute]
        public override string Name
        {
            get { return ConnectionNo.ToString(); }
            set { int no; if (int.TryParse(value, out no)) ConnectionNo = no; }
        }
    }

    /// <summary>The password that keys the encrypted sections of a configuration file.</summary>
    public class PasswordInfo : ConfigurationNode
    {
        /// <summary>
        /// The stored password is the element's inner text rather than an attribute.
        /// </summary>
        [XmlText] public string Password { get; set; }

        /// <summary>
        /// This accessor follows the same null-or-empty pass-through and Encryption round trip as
        /// ConnectionInfo.DecryptedPassword.
        /// </summary>
        [XmlIgnore]
        public string DecryptedPassword
        {
            get { return string.IsNullOrEmpty(Password) ? Password : Encryption.DecryptString(Password); }
            set { Password = string.IsNullOrEmpty(value) ? value : Encryption.EncryptString(value); }
        }
    }

    /// <summary>
    /// These are plain SMTP settings. Port is 0 and EnableSsl is false when their attributes are
    /// absent, and Password has no decrypting accessor here.
    /// </summary>
    public class SMTPSettingsInfo : ConfigurationNode
    {
        [XmlAttribute] public string Server { get; set; }
        [XmlAttribute] public int Port { get; set; }
        [XmlAttribute] public string UserName { get; set; }
        [XmlAttribute] public string Password { get; set; }
        [XmlAttribute] public bool EnableSsl { get; set; }
        [XmlAttribute] public string From { get; set; }
    }

    /// <summary>
    /// CustomerLicenseInfo is a plain holder of a customer name and license key. Unlike most nodes
    /// here, it declares its own Name.
    /// </summary>
    public class CustomerLicenseInfo : ConfigurationNode, ICustomerLicense
    {
        [XmlAttribute] public string Name { get; set; }
        [XmlAttribute] public string LicenseKey { get; set; }
    }

    /// <summary>The root element of every configuration file.</summary>
    public class RootInfo : ConfigurationNode
    {
        /// <summary>
        /// Each array below is null when its wrapper element is missing from the file, and an empty
        /// array when the wrapper is present but has no items.
        /// </summary>
        [XmlArray("Messages"), XmlArrayItem("Message")] public MessageInfo[] Messages { get; set; }
        [XmlArray("DataProviders"), XmlArrayItem("DataProvider")] public DataProviderInfo[] DataProviders { get; set; }
        [XmlArray("MenuItems"), XmlArrayItem("MenuItem")] public MenuItemInfo[] MenuItems { get; set; }
        [XmlArray("Parameters"), XmlArrayItem("Parameter")] public ParameterInfo[] Parameters { get; set; }
        [XmlArray("Columns"), XmlArrayItem("Column")] public ColumnInfo[] Columns { get; set; }
        [XmlArray("Queries"), XmlArrayItem("Query")] public QueryInfo[] Queries { get; set; }
        [XmlArray("Categories"), XmlArrayItem("Category")] public CategoryInfo[] Categories { get; set; }
        [XmlArray("Substitutions"), XmlArrayItem("Substitution")] public SubstitutionInfo[] Substitutions { get; set; }
        [XmlArray("Functions"), XmlArrayItem("Function")] public FunctionInfo[] Functions { get; set; }
        [XmlArray("Lists"), XmlArrayItem("List")] public ListInfo[] Lists { get; set; }
        [XmlArray("Tables"), XmlArrayItem("Table")] public TableInfo[] Tables { get; set; }
        [XmlArray("Drilldowns"), XmlArrayItem("Drilldown")] public DrilldownInfo[] Drilldowns { get; set; }
        [XmlArray("Visualisations"), XmlArrayItem("Visualisation")] public VisualisationInfo[] Visualisations { get; set; }
        [XmlArray("ControlDefinitions"), XmlArrayItem("ControlDefinition")] public ControlDefinitionInfo[] ControlDefinitions { get; set; }
        /// <summary>
        /// The XML wrapper is named DataModels, while the property is DBModels.
        /// </summary>
        [XmlArray("DataModels"), XmlArrayItem("DataModel")] public DBModelInfo[] DBModels { get; set; }
        [XmlArray("Connections"), XmlArrayItem("Connection")] public ConnectionInfo[] Connections { get; set; }
        [XmlArray("Licenses"), XmlArrayItem("License")] public LicenseInfo[] Licenses { get; set; }
        [XmlArray("FilePaths"), XmlArrayItem("FilePath")] public FilePathInfo[] FilePaths { get; set; }
        [XmlArray("Features"), XmlArrayItem("Feature")] public FeatureInfo[] Features { get; set; }
        [XmlElement("SMTPSettings")] public SMTPSettingsInfo SMTPSettings { get; set; }

        /// <summary>WorkbookUpgrade sections, read by ConfigurationManager into WorkbookUpgrades.</summary>
        [XmlAnyElement("WorkbookUpgrade")] public System.Xml.XmlElement[] WorkbookUpgradeElements { get; set; }

        [XmlElement("Password")] public PasswordInfo Password { get; set; }
        /// <summary>
        /// The Encrypted* elements sit beside the plain Connections, Licenses, FilePaths, Features
        /// and SMTPSettings members. Each carries items of the matching type in encrypted form.
        /// </summary>
        [XmlElement("EncryptedConnections")] public EncryptedDataCollection<ConnectionInfo> EncryptedConnections { get; set; }
        [XmlElement("EncryptedLicenses")] public EncryptedDataCollection<LicenseInfo> EncryptedLicenses { get; set; }
        [XmlElement("EncryptedFilePaths")] public EncryptedDataCollection<FilePathInfo> EncryptedFilePaths { get; set; }
        [XmlElement("EncryptedFeatures")] public EncryptedDataCollection<FeatureInfo> EncryptedFeatures { get; set; }
        [XmlElement("EncryptedSMTPSettings")] public EncryptedDataCollection<SMTPSettingsInfo> EncryptedSMTPSettings { get; set; }
    }
}
