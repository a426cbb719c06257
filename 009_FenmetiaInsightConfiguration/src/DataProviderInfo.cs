/*
 * Describes one data provider as an XML-serializable configuration node. Each setting maps to an
 * XML attribute, except ProviderQuery, which is a child element, and Models, MetaDataFilters and
 * Parameters, which are wrapped lists. XmlSerializer builds the object through the parameterless
 * constructor and then assigns whatever attributes and elements are present, so anything absent
 * keeps its constructor or type default. Code that consumes the provider through IDataProvider
 * reads the same values through explicit, get-only members that forward to the public properties,
 * so only holders of the concrete class can change them.
 */
#region

using System;
using System.Xml.Serialization;
using Fenmetia.Insight.Configuration;

#endregion

namespace Fenmetia.Insight.Configuration
{
  /// <summary>
  /// DataProviderType is used with the DataProvider item type, declaring the CLR <see cref="Type"/> used to instantiate
  /// the data provider.
  /// </summary>
  public class DataProviderInfo : NamedConfigurationNode, IDataProvider
  {
    #region Constructors and Destructors

    /// <summary>
    /// SnippetPrefix is the only default here that differs from its type default, since
    /// AutoLoadModel is already false by default. XmlSerializer runs this constructor before
    /// reading attributes, so a SnippetPrefix or AutoLoadModel attribute in the XML replaces these
    /// values.
    /// </summary>
    public DataProviderInfo()
    {
      SnippetPrefix = "#";
      AutoLoadModel = false;
    }

    #endregion

    /// <summary>
    /// Backing fields for the properties below. Strings start null, the two Int32 timeouts start at
    /// 0, and the enum fields start at the value 0 until something assigns them.
    /// </summary>
    private SaveLocation _SaveCredentialsLocation;
    private string _ParameterTextQualifier;
    private string _Description;
    private string _ParameterPrefix;
    private string _SnippetPrefix;
    private string _Assembly;
    private string _ConnectionType;
    private string _Type;
    private string _ConnectionString;
    private string _DefaultAuthenticationMethod;
    private string _DefaultUserName;
    private string _DefaultServer;
    private string _DefaultDatabase;
    private Int32 _DefaultCommandTimeout;
    private string _AuthenticationMethod;
    private string _UserName;
    private string _Server;
    private string _Database;
    private Int32 _CommandTimeout;
    private PassParametersAs _PassParametersAs;
    private string _MetaDataProviderType;
    private string _MetaDataProviderAssembly;
    private string _SyntaxProviderType;
    private string _SytnaxProviderAssembly;
    private string _LicenseManagerAssembly;
    private string _LicenseManagerType;
    private TextType _TextType;
    private QueryInfo _ProviderQuery;
    private bool _AutoLoadModel;
    private bool _CaseSensitive;
    /// <summary>
    /// The array fields stay null, not empty, when the matching wrapper element is absent from the
    /// XML.
    /// </summary>
    private DBModelInfo[] _Models;
    private MetaDataFilterInfo[] _MetaDataFilters;
    private ParameterBaseInfo[] _Parameters;

    /// <summary>
    /// Being const, "@" is copied into the compiled code of any assembly that reads it, so changing
    /// it means rebuilding those assemblies. It is separate from ParameterPrefix, which this class
    /// leaves null unless it is assigned.
    /// </summary>
    public const string InsightParameterPrefix = "@";

    #region Properties

    /// <summary>
    /// The IntellisenseValues attribute is given the names "Local", "ConnectionFile" and "Service"
    /// as plain strings. XmlSerializer itself reads this attribute by matching its text against the
    /// SaveLocation member names, and text that matches no member makes deserialization fail.
    /// </summary>
    [XmlAttribute]
    [IntellisenseValues(new[] { "Local", "ConnectionFile", "Service" })]
    public SaveLocation SaveCredentialsLocation
    {
      get
      {
        return _SaveCredentialsLocation;
      }
      set
      {
        _SaveCredentialsLocation = value;
      }
    }

    [XmlAttribute]
    public string ParameterTextQualifier
    {
      get
      {
        return _ParameterTextQualifier;
      }
      set
      {
        _ParameterTextQualifier = value;
      }
    }

    [XmlAttribute]
    public string Description
    {
      get
      {
        return _Description;
      }
      set
      {
        _Description = value;
      }
    }

    [XmlAttribute]
    public string ParameterPrefix
    {
      get
      {
        return _ParameterPrefix;
      }
      set
      {
        _ParameterPrefix = value;
      }
    }

    /// <summary>
    /// Starts as "#" from the constructor. An empty attribute value in the XML replaces it with an
    /// empty string rather than restoring the default.
    /// </summary>
    [XmlAttribute]
    public string SnippetPrefix
    {
      get
      {
        return _SnippetPrefix;
      }
      set
      {
        _SnippetPrefix = value;
      }
    }

    [XmlAttribute]
    public string Assembly
    {
      get
      {
        return _Assembly;
      }

      set
      {
        _Assembly = value;
      }
    }

    /// <summary>
    /// How is the connection made to the database server?
    /// </summary>
    [XmlAttribute]
    public string ConnectionType
    {
      get
      {
        return _ConnectionType;
      }

      set
      {
        _ConnectionType = value;
      }
    }

    /// <summary>
    /// The type used to connect to the database.
    /// </summary>
    [XmlAttribute]
    public string Type
    {
      get
      {
        return _Type;
      }
      set
      {
        _Type = value;
      }
    }

    /// <summary>
    /// The explicit XML name equals the property name, so the attribute is ConnectionString either
    /// way. Renaming the property would leave the XML name unchanged.
    /// </summary>
    [XmlAttribute("ConnectionString")]
    public string ConnectionString
    {
      get
      {
        return _ConnectionString;
      }
      set
      {
        _ConnectionString = value;
      }
    }

    [XmlAttribute]
    public string DefaultAuthenticationMethod
    {
      get
      {
        return _DefaultAuthenticationMethod;
      }
      set
      {
        _DefaultAuthenticationMethod = value;
      }
    }

    [XmlAttribute]
    public string DefaultUserName
    {
      get
      {
        return _DefaultUserName;
      }

      set
      {
        _DefaultUserName = value;
      }
    }

    [XmlAttribute]
    public string DefaultServer
    {
      get
      {
        return _DefaultServer;
      }
      set
      {
        _DefaultServer = value;
      }
    }

    [XmlAttribute]
    public string DefaultDatabase
    {
      get
      {
        return _DefaultDatabase;
      }
      set
      {
        _DefaultDatabase = value;
      }
    }

    /// <summary>
    /// XmlSerializer parses this attribute as an xs:int, so text that is not a whole number within
    /// Int32 range makes deserialization fail.
    /// </summary>
    [XmlAttribute]
    public Int32 DefaultCommandTimeout
    {
      get
      {
        return _DefaultCommandTimeout;
      }
      set
      {
        _DefaultCommandTimeout = value;
      }
    }

    [XmlAttribute]
    public string AuthenticationMethod
    {
      get
      {
        return _AuthenticationMethod;
      }
      set
      {
        _AuthenticationMethod = value;
      }
    }

    [XmlAttribute]
    public string UserName
    {
      get
      {
        return _UserName;
      }

      set
      {
        _UserName = value;
      }
    }

    [XmlAttribute]
    public string Server
    {
      get
      {
        return _Server;
      }
      set
      {
        _Server = value;
      }
    }

    [XmlAttribute]
    public string Database
    {
      get
      {
        return _Database;
      }
      set
      {
        _Database = value;
      }
    }

    /// <summary>
    /// Same parsing rule as DefaultCommandTimeout; an absent attribute leaves 0.
    /// </summary>
    [XmlAttribute]
    public Int32 CommandTimeout
    {
      get
      {
        return _CommandTimeout;
      }
      set
      {
        _CommandTimeout = value;
      }
    }

    /// <summary>
    /// How are parameters passed to the named statement?
    /// </summary>
    [XmlAttribute]
    public PassParametersAs PassParametersAs
    {
      get
      {
        return _PassParametersAs;
      }
      set
      {
        _PassParametersAs = value;
      }
    }

    [XmlAttribute]
    public string MetaDataProviderType
    {
      get
      {
        return _MetaDataProviderType;
      }
      set
      {
        _MetaDataProviderType = value;
      }
    }

    [XmlAttribute]
    public string MetaDataProviderAssembly
    {
      get
      {
        return _MetaDataProviderAssembly;
      }
      set
      {
        _MetaDataProviderAssembly = value;
      }
    }

    [XmlAttribute]
    public string SyntaxProviderType
    {
      get
      {
        return _SyntaxProviderType;
      }
      set
      {
        _SyntaxProviderType = value;
      }
    }

    /// <summary>
    /// The XML attribute name is taken from the property name exactly as spelled here. An attribute
    /// spelled any other way is not matched and the value stays null.
    /// </summary>
    [XmlAttribute]
    public string SytnaxProviderAssembly
    {
      get
      {
        return _SytnaxProviderAssembly;
      }
      set
      {
        _SytnaxProviderAssembly = value;
      }
    }

    [XmlAttribute]
    public string LicenseManagerAssembly
    {
      get
      {
        return _LicenseManagerAssembly;
      }
      set
      {
        _LicenseManagerAssembly = value;
      }
    }

    [XmlAttribute]
    public string LicenseManagerType
    {
      get
      {
        return _LicenseManagerType;
      }
      set
      {
        _LicenseManagerType = value;
      }
    }

    [XmlAttribute]
    public TextType TextType
    {
      get
      {
        return _TextType;
      }
      set
      {
        _TextType = value;
      }
    }

    /// <summary>
    /// The query used to extract the current data model for the specified type.
    /// Different queries are used depending on the type of data provider.
    /// </summary>
    [XmlElement]
    public QueryInfo ProviderQuery
    {
      // QueryInfo is a complex type, so it is stored as a ProviderQuery child element rather than
      // an attribute. It is null when that element is absent.
      get
      {
        return _ProviderQuery;
      }
      set
      {
        _ProviderQuery = value;
      }
    }

    [XmlAttribute]
    public bool AutoLoadModel
    {
      get
      {
        return _AutoLoadModel;
      }
      set
      {
        _AutoLoadModel = value;
      }
    }

    [XmlAttribute]
    public bool CaseSensitive
    {
      get
      {
        return _CaseSensitive;
      }

      set
      {
        _CaseSensitive = value;
      }
    }

    /// <summary>
    /// Read from a Models element that holds one Model element per entry. An empty Models element
    /// yields an empty array, while a missing one leaves null, so readers must check for null.
    /// </summary>
    [XmlArray("Models")]
    [XmlArrayItem("Model")]
    public DBModelInfo[] Models
    {
      get
      {
        return _Models;
      }
      set
      {
        _Models = value;
      }
    }


    /// <summary>
    /// MetaDataFilters may be used to include or exclude certain data models or tables.
    /// </summary>
    [XmlArray("MetaDataFilters")]
    [XmlArrayItem("MetaDataFilter")]
    public MetaDataFilterInfo[] MetaDataFilters
    {
      // Same wrapped-list shape, with MetaDataFilter items under MetaDataFilters.
      get
      {
        return _MetaDataFilters;
      }

      set
      {
        _MetaDataFilters = value;
      }
    }

    /// <summary>
    /// Same shape, with Parameter items. The array is handed out by reference, so a caller that
    /// edits an element changes this configuration.
    /// </summary>
    [XmlArray("Parameters")]
    [XmlArrayItem("Parameter")]
    public ParameterBaseInfo[] Parameters
    {
      get
      {
        return _Parameters;
      }

      set
      {
        _Parameters = value;
      }
    }

    #endregion

    #region Methods

    /// <summary>
    /// Returns Description alone, so the display text is null when no Description attribute was
    /// read.
    /// </summary>
    public override string ToString()
    {
      return Description;
    }

    #endregion

    #region Non-Public Members

    #region Implementation of IDataProvider

    /// <summary>
    /// The IDataProvider members from here on are explicit and get-only. Each forwards to the
    /// public property of the same name, so an IDataProvider reference can read the settings but
    /// not change them. A change made through the public setters shows up here at once.
    /// </summary>
    string IDataProvider.Assembly
    {
      get
      {
        return Assembly;
      }
    }

    string IDataProvider.ConnectionString
    {
      get
      {
        return ConnectionString;
      }
    }

    string IDataProvider.ConnectionType
    {
      get
      {
        return ConnectionType;
      }
    }

    string IDataProvider.ParameterPrefix
    {
      get
      {
        return ParameterPrefix;
      }
    }

    string IDataProvider.SnippetPrefix
    {
      get
      {
        return SnippetPrefix;
      }
    }

    string IDataProvider.Type
    {
      get
      {
        return Type;
      }
    }

    string IDataProvider.AuthenticationMethod
    {
      get
      {
        return AuthenticationMethod;
      }
    }

    string IDataProvider.Database
    {
      get
      {
        return Database;
      }
    }

    string IDataProvider.Description
    {
      get { return Description; }
    }

    string IDataProvider.Server
    {
      get
      {
        return Server;
      }
    }

    Int32 IDataProvider.CommandTimeout
    {
      get
      {
        return CommandTimeout;
      }
    }

    string IDataProvider.UserName
    {
      get
      {
        return UserName;
      }
    }

    string IDataProvider.DefaultAuthenticationMethod
    {
      get
      {
        return DefaultAuthenticationMethod;
      }
    }

    string IDataProvider.DefaultDatabase
    {
      get
      {
        return DefaultDatabase;
      }
    }

    string IDataProvider.DefaultServer
    {
      get
      {
        return DefaultServer;
      }
    }

    Int32 IDataProvider.DefaultCommandTimeout
    {
      get
      {
        return DefaultCommandTimeout;
      }
    }

    string IDataProvider.DefaultUserName
    {
      get
      {
        return DefaultUserName;
      }
    }

    PassParametersAs IDataProvider.PassParametersAs
    {
      get
      {
        return PassParametersAs;
      }
    }

    string IDataProvider.MetaDataProviderAssembly
    {
      get
      {
        return MetaDataProviderAssembly;
      }
    }

    string IDataProvider.MetaDataProviderType
    {
      get
      {
        return MetaDataProviderType;
      }
    }

    string IDataProvider.SyntaxProviderType
    {
      get
      {
        return SyntaxProviderType;
      }
    }

    /// <summary>
    /// Returns the stored QueryInfo, including null, as IQuery. The implicit conversion means
    /// QueryInfo implements IQuery.
    /// </summary>
    IQuery IDataProvider.ProviderQuery
    {
      get
      {
        return ProviderQuery;
      }
    }

    bool IDataProvider.AutoLoadModel
    {
      get { return AutoLoadModel; }
    }

    bool IDataProvider.CaseSensitive
    {
      get
      {
        return CaseSensitive;
      }
    }

    ParameterBaseInfo[] IDataProvider.Parameters
    {
      get { return Parameters; }
    }

    /// <summary>
    /// Array covariance lets the MetaDataFilterInfo[] be returned as IMetaDataFilter[] without
    /// copying. Storing an element of some other IMetaDataFilter type into it through this view
    /// throws ArrayTypeMismatchException.
    /// </summary>
    IMetaDataFilter[] IDataProvider.MetaDataFilters
    {
      get
      {
        return MetaDataFilters;
      }
    }

    /// <summary>
    /// Returns the stored array itself, not a copy.
    /// </summary>
    DBModelInfo[] IDataProvider.Models
    {
      get
      {
        return Models;
      }
    }

    string IDataProvider.LicenseManagerAssembly
    {
      get { return LicenseManagerAssembly; }
    }

    string IDataProvider.LicenseManagerType
    {
      get { return LicenseManagerType; }
    }

    TextType IDataProvider.TextType
    {
      get { return TextType; }
    }

    SaveLocation IDataProvider.SaveCredentialsLocation
    {
      get { return SaveCredentialsLocation; }
    }

    string IDataProvider.ParameterTextQualifier
    {
      get { return ParameterTextQualifier; }
    }

    #endregion

    #endregion
  }    
}
