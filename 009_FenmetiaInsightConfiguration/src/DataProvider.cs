/*
 * Wraps an IDataProvider as a configuration node, passing most properties straight through to the
 * wrapped instance and adding a few derived behaviours. A process-wide static switch can force
 * every instance to report literal parameter passing. The query-builder syntax provider is created
 * lazily on first request and cached for the instance. When a type name is configured, that
 * creation uses reflection, and SupportsQueryBuilder probes whether it succeeds. GetDBModel builds
 * and caches one combined model by folding the provider's model list together with matching
 * globally configured models.
 */
using System;
using System.Linq;

using ActiveQueryBuilder = ActiveDatabaseSoftware.ActiveQueryBuilder;
using System.Reflection;

namespace Fenmetia.Insight.Configuration
{
    public class DataProvider : NamedConfigurationNode, IDataProvider
    {

        #region Fields

        /// <summary>
        /// Shared by every DataProvider in the process; while true, PassParametersAs reports
        /// Literal whatever the wrapped provider says.
        /// </summary>
        static bool _LiteralParameterOverride = false;
        public static bool LiteralParameterOverride
        {
            get { return DataProvider._LiteralParameterOverride; }
            set { DataProvider._LiteralParameterOverride = value; }
        }
        /// <summary>
        /// Source of nearly every property value; it is read on each access rather than copied, so
        /// changes to it show through immediately.
        /// </summary>
        IDataProvider _idataprovider;
        /// <summary>
        /// Created lazily by GetSyntaxProvider and reused for the life of this instance.
        /// </summary>
        ActiveQueryBuilder.BaseSyntaxProvider _sytnaxProvider;

        /// <summary>
        /// Combined model cached by GetDBModel; it stays null while Models is null or empty.
        /// </summary>
        DBModel _modelInstance;

        #endregion

        #region Constructor

        /// <summary>
        /// The wrapped provider supplies the values for all the pass-through properties below.
        /// </summary>
        public DataProvider(IDataProvider idataProvider)
        {
            _idataprovider = idataProvider;
        }

        /// <summary>
        /// Displays the wrapped provider's description.
        /// </summary>
        public override string ToString()
        {
            return Description;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns the cached syntax provider, creating it on first call. A blank
        /// SyntaxProviderType gives an AutoSyntaxProvider; otherwise the named type is looked up in
        /// the ActiveQueryBuilder2 assembly and built through its parameterless constructor.
        /// </summary>
        internal ActiveQueryBuilder.BaseSyntaxProvider GetSyntaxProvider()
        {
            try
            {
                if (_sytnaxProvider == null)
                {
                    if (string.IsNullOrWhiteSpace(SyntaxProviderType))
                    {
                        _sytnaxProvider = new ActiveDatabaseSoftware.ActiveQueryBuilder.AutoSyntaxProvider();
                    }
                    else
                    {
                        // The type name must resolve inside this assembly; if the assembly or the
                        // type is not found, the following lines throw and the catch below wraps
                        // the error.
                        Assembly abc = System.Reflection.Assembly.LoadWithPartialName("ActiveDatabaseSoftware.ActiveQueryBuilder2");
                        Type sp = abc.GetType(SyntaxProviderType);
                        _sytnaxProvider = (ActiveQueryBuilder.BaseSyntaxProvider)Activator.CreateInstance(sp);
                    }
                }
                return _sytnaxProvider;
            }
            catch (Exception ex)
            {
                // Any failure, including a created type that fails the cast to BaseSyntaxProvider,
                // is reported with the configured type name and the original exception as inner
                // exception. Because the assignment never completes, _sytnaxProvider stays null
                // and the next call tries again.
                throw new InsightException("The provider '" + SyntaxProviderType + "' could not be loaded.", ex);
            }
        }

        /// <summary>
        /// True only when a syntax provider type is configured and can actually be created; a blank
        /// type name gives false, even though GetSyntaxProvider would then fall back to
        /// AutoSyntaxProvider.
        /// </summary>
        public bool SupportsQueryBuilder
        {
            get
            {
                bool __ReturnValue = !string.IsNullOrWhiteSpace(SyntaxProviderType);
                if (__ReturnValue)
                {
                    try
                    {
                        // Called for its side effect of loading and caching the provider, so a
                        // successful probe means later GetSyntaxProvider calls reuse the same
                        // instance.
                        GetSyntaxProvider();
                    }
                    catch (InsightException ex)
                    {
                        __ReturnValue = false;
                    }
                }
                return __ReturnValue;
            }
        }

        #endregion

        #region GetDBModel

        /// <summary>
        /// Constructs a combined model from this data provider's set of models. This may be cached.
        /// </summary>
        internal DBModel GetDBModel()
        {
            // Built only once. While Models is null or empty, _modelInstance stays null, so each
            // call retries and returns null.
            if (_modelInstance == null && Models != null)
            {
                foreach (DBModelInfo i in Models)
                {
                    // The first model seeds the combined instance and later ones are merged in
                    // order. For example, Models [A, B] gives new DBModel(A), then global A if
                    // any, then B merged in, then global B.
                    if (_modelInstance == null)
                    {
                        // make the instance.
                        _modelInstance = new DBModel(i);
                        _modelInstance.SetParent(this);
                    }
                    else
                    {
                        _modelInstance.MergeWith(i);
                    }

                    // look for a global version of this model
                    DBModel configDBModel = ConfigurationManager.Instance.DBModels[i.Name, CaseSensitive];
                    if (configDBModel != null)
                        _modelInstance.MergeWith(configDBModel);
                }


            }
            return _modelInstance;
        }

        #endregion

#region public string Assembly
public string Assembly
{
get { return _idataprovider.Assembly; }
}
#endregion

#region public string AuthenticationMethod
public string AuthenticationMethod
{
get { return _idataprovider.AuthenticationMethod; }
}
#endregion

#region public int CommandTimeout
public int CommandTimeout
{
get { return _idataprovider.CommandTimeout; }
}
#endregion

#region public string ConnectionString
public string ConnectionString
{
get { return _idataprovider.ConnectionString; }
}
#endregion

#region public string ConnectionType
public string ConnectionType
{
get { return _idataprovider.ConnectionType; }
}
#endregion

#region public string Database
public string Database
{
get { return _idataprovider.Database; }
}
#endregion

#region public string DefaultAuthenticationMethod
public string DefaultAuthenticationMethod
{
get { return _idataprovider.DefaultAuthenticationMethod; }
}
#endregion

#region public int DefaultCommandTimeout
public int DefaultCommandTimeout
{
get { return _idataprovider.DefaultCommandTimeout; }
}
#endregion

#region public string DefaultDatabase
public string DefaultDatabase
{
get { return _idataprovider.DefaultDatabase; }
}
#endregion

#region public string DefaultServer
public string DefaultServer
{
get { return _idataprovider.DefaultServer; }
}
#endregion

#region public string DefaultUserName
public string DefaultUserName
{
get { return _idataprovider.DefaultUserName; }
}
#endregion

#region public string Description
public string Description
{
get { return _idataprovider.Description; }
}
#endregion

#region public string MetaDataProviderAssembly
public string MetaDataProviderAssembly
{
get { return _idataprovider.MetaDataProviderAssembly; }
}
#endregion

#region public string MetaDataProviderType
public string MetaDataProviderType
{
get { return _idataprovider.MetaDataProviderType; }
}
#endregion

#region public string ParameterPrefix
public string ParameterPrefix
{
get { return _idataprovider.ParameterPrefix; }
}
#endregion

#region public string SnippetPrefix
public string SnippetPrefix
{
get { return _idataprovider.SnippetPrefix; }
}
#endregion

#region public PassParametersAs PassParametersAs
public PassParametersAs PassParametersAs
{
// The static override wins over the wrapped provider's setting, forcing Literal for every instance
// while it is set.
get { if (LiteralParameterOverride)
return PassParametersAs.Literal; else
return _idataprovider.PassParametersAs; }
}
#endregion

#region public string Server
public string Server
{
get { return _idataprovider.Server; }
}
#endregion

#region public string SyntaxProviderType
public string SyntaxProviderType
{
get { return _idataprovider.SyntaxProviderType; }
}
#endregion

#region public string Type
public string Type
{
get { return _idataprovider.Type; }
}
#endregion

#region public string UserName
public string UserName
{
get { return _idataprovider.UserName; }
}
#endregion

#region public  AutoLoadModel

/// <summary>
/// Implemented explicitly, so code using the class directly sees ModelLoadMode rather than this
/// flag.
/// </summary>
bool IDataProvider.AutoLoadModel
{
get { return _idataprovider.AutoLoadModel; }
}
public ModelLoadMode ModelLoadMode {
// Maps the flag so that true gives Hidden and false gives None; no other mode is produced here.
get { if (((IDataProvider)this).AutoLoadModel) return ModelLoadMode.Hidden; else return ModelLoadMode.None; }
}

#endregion

#region public bool CaseSensitive
public bool CaseSensitive
{
get { return _idataprovider.CaseSensitive; }
}
#endregion

#region public ParameterBaseInfo[] Parameters
public ParameterBaseInfo[] Parameters
{
get { return _idataprovider.Parameters; }
}
#endregion

#region public IMetaDataFilter[] MetaDataFilters
public IMetaDataFilter[] MetaDataFilters
{
get { return _idataprovider.MetaDataFilters; }
}
#endregion

#region public IQuery ProviderQuery
public IQuery ProviderQuery
{
get { return _idataprovider.ProviderQuery; }
}
#endregion

#region public DBModelInfo[] Models
public DBModelInfo[] Models
{
get { return _idataprovider.Models; }
}
#endregion

#region public string LicenseManagerAssembly
public string LicenseManagerAssembly
{
get { return _idataprovider.LicenseManagerAssembly; }
}
#endregion

#region public string LicenseManagerType
public string LicenseManagerType
{
get { return _idataprovider.LicenseManagerType; }
}
#endregion

#region public TextType TextType
public TextType TextType
{
get { return _idataprovider.TextType; }
}
#endregion

#region public SaveLocation SaveCredentialsLocation
public SaveLocation SaveCredentialsLocation
{
get { return _idataprovider.SaveCredentialsLocation; }
}
#endregion

#region public string ParameterTextQualifier
public string ParameterTextQualifier
{
get { return _idataprovider.ParameterTextQualifier; }
}
#endregion

    }

}
