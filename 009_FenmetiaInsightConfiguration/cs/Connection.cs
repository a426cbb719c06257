// The runtime connection of Fenmetia.Insight.Configuration: a configured connection (ConnectionInfo)
// joined to its data provider, its parameters and the user's credentials. Missing in the first
// commit; written from its callers.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Linq;
    using System.Reflection;

    /// <summary>
    /// Wraps a configured connection record and works out, on first use, what is needed to reach
    /// its database. The data provider is looked up by name in the configuration manager and
    /// cached. The parameters are merged from that provider and the record, and the data model is
    /// built once from the provider's model. Credentials come first from values set on this
    /// instance, then from the connection manager's stored credentials, then from the record.
    /// GetConnectionString fills the provider's template from those values, GetDBConnection creates
    /// a provider-typed connection with that string, and Open and OpenPool open it, setting IsValid
    /// and raising ConnectionError on failure.
    /// </summary>
    public class Connection : NamedConfigurationNode, IConnection
    {
        /// <summary>
        /// The record that every pass-through property reads; it is set once, in the constructor.
        /// </summary>
        private readonly ConnectionInfo _info;
        /// <summary>
        /// Cached after the first successful lookup; while the provider name is empty or unknown it
        /// stays null, so each read of DataProvider tries the lookup again.
        /// </summary>
        private DataProvider _dataProvider;
        /// <summary>
        /// Built on the first read of Parameters and reused from then on.
        /// </summary>
        private ParameterCollection _parameters;
        /// <summary>
        /// Connections opened by OpenPool and kept open until ClosePool; every access locks the
        /// list itself.
        /// </summary>
        private readonly List<DbConnection> _pool = new List<DbConnection>();

        /// <summary>Raised when a connection to the database fails; a handler may mark it handled.</summary>
        public static event EventHandler<ExceptionEventArgs> ConnectionError;

        public Connection(ConnectionInfo info)
            : base(info)
        {
            _info = info;
            // A new connection starts out valid, so it is tried before any failure marks it
            // otherwise.
            IsValid = true;
        }

        public ConnectionInfo ConnectionInfo
        {
            get { return _info; }
        }

        public int ConnectionNo
        {
            get { return _info.ConnectionNo; }
        }

        public override string Name
        {
            // The name is always the connection number as text, so number 3 gives "3"; the setter
            // ignores what it is given, so the name cannot drift from the number.
            get { return _info.ConnectionNo.ToString(); }
            set { }
        }

        public string DataProviderName
        {
            get { return _info.DataProviderName; }
        }

        public string Description
        {
            get { return _info.Description; }
        }

        public string Server
        {
            get { return _info.Server; }
        }

        public string Database
        {
            get { return _info.Database; }
        }

        public AuthenticationType AuthenticationType
        {
            get { return _info.AuthenticationType; }
        }

        /// <summary>The connection's timeout, else the data provider's.</summary>
        public int CommandTimeout
        {
            get
            {
                // A configured timeout of 0 or more wins, so 0 is kept as given; only a negative
                // value falls back to the provider's timeout, or to 0 when there is no provider.
                if (_info.CommandTimeout >= 0) return _info.CommandTimeout;
                return DataProvider == null ? 0 : DataProvider.CommandTimeout;
            }
        }

        public ModelLoadMode LoadModelMode
        {
            get { return _info.LoadModelMode; }
        }

        /// <summary>Whether queries of this connection may be edited (unless the configuration says "false").</summary>
        public bool AllowQueryEditing
        {
            get
            {
                bool allowed;
                // Editing is refused only when the setting parses as a boolean false ("false",
                // "False"); null, empty, "true" or unparsable text such as "no" all give true.
                return !(bool.TryParse(_info.AllowQueryEditing, out allowed) && !allowed);
            }
        }

        /// <summary>The most rows a list reads (the connection's, else the application setting).</summary>
        public int MaxRecords
        {
            // A configured count of 0 or less falls back to the application setting: 0 uses
            // AppSettingshelpers.MaxRecordCount, while 500 uses 500.
            get { return _info.MaxRecords > 0 ? _info.MaxRecords : AppSettingshelpers.MaxRecordCount; }
        }

        /// <summary>False once the connection failed, until ConnectionManager.ClearErrorFlags.</summary>
        public bool IsValid { get; set; }

        /// <summary>
        /// Values set on this instance, which win over stored credentials and the record whenever
        /// they are not null; _password holds the encrypted form written by the DecryptedPassword
        /// setter.
        /// </summary>
        private string _userName;
        private string _password;

        /// <summary>
        /// The user name: one set here (a connection test), else the user's credentials', else the
        /// configured one.
        /// </summary>
        public string UserName
        {
            get
            {
                // Only null falls through, so an empty string set here still counts as set.
                if (_userName != null) return _userName;
                var credentials = ConnectionManager.GetCredentials(this, false);
                // Stored credentials win only when their user name is not empty; otherwise the
                // configured name is used.
                return credentials != null && !string.IsNullOrEmpty(credentials.UserName) ? credentials.UserName : _info.UserName;
            }
            set { _userName = value; }
        }

        /// <summary>The password, encrypted (Encryption.EncryptString).</summary>
        public string Password
        {
            get
            {
                if (_password != null) return _password;
                var credentials = ConnectionManager.GetCredentials(this, false);
                // Same order as UserName: the value set here, then a non-empty stored password,
                // then the configured one.
                return credentials != null && !string.IsNullOrEmpty(credentials.Password) ? credentials.Password : _info.Password;
            }
        }

        public string DecryptedPassword
        {
            get
            {
                var password = Password;
                // A null or empty password is returned as it is, without decrypting.
                return string.IsNullOrEmpty(password) ? password : Encryption.DecryptString(password);
            }
            // Setting null clears the value set here, so Password falls back to the stored or
            // configured one; any other value is kept encrypted.
            set { _password = value == null ? null : Encryption.EncryptString(value); }
        }

        public DataProvider DataProvider
        {
            get
            {
                if (_dataProvider == null && !string.IsNullOrEmpty(DataProviderName))
                {
                    // The provider definition is found by name among the configuration manager's
                    // provider infos, and SetParent links the new provider back to this
                    // connection.
                    var info = ConfigurationManager.Instance.DataProviderInfos[DataProviderName];
                    if (info != null)
                    {
                        _dataProvider = new DataProvider(info);
                        _dataProvider.SetParent(this);
                    }
                }
                return _dataProvider;
            }
        }

        public bool CaseSensitive
        {
            get { return DataProvider != null && DataProvider.CaseSensitive; }
        }

        public StringComparison OrdinalStringComparison
        {
            get { return StringHelper.GetOrdinalComparison(CaseSensitive); }
        }

        public TableNameStringComparer TableNameComparer
        {
            get
            {
                var model = GetDBModel();
                // A new comparer is made on each call; it carries the model's default schema, or
                // null when no model can be built.
                return new TableNameStringComparer(CaseSensitive, model == null ? null : model.DefaultSchema);
            }
        }

        /// <summary>
        /// The connection's parameters: the data provider's, with the connection's values (their
        /// configured defaults, required ones included) as their user values.
        /// </summary>
        public ParameterCollection Parameters
        {
            get
            {
                if (_parameters == null)
                {
                    // Without a provider only the record's own parameters are used; with one, the
                    // connection manager merges the record's parameters with the provider's.
                    _parameters = DataProvider == null
                        ? new ParameterCollection(this, (IEnumerable<IParameterBase>)_info.Parameters)
                        : new ParameterCollection(this, ConnectionManager.MergeParameters(_info, DataProvider).Cast<IParameterBase>());
                    _parameters.DefaultUserValues(false, true);
                }
                return _parameters;
            }
        }

        IEnumerable<IParameterBase> IConnection.Parameters
        {
            get { return Parameters.Cast<IParameterBase>(); }
        }

        /// <summary>Whether the data model of the connection has been loaded.</summary>
        public bool ModelLoaded
        {
            get
            {
                var model = GetDBModel();
                // Only a model whose LoadedMode is Full counts as loaded; Hidden or None, a
                // missing provider or a missing model all give false.
                return model != null && model.LoadedMode == ModelLoadMode.Full;
            }
        }

        private DBModel _model;

        /// <summary>
        /// The data model of the connection: the data provider's models, bound to this connection
        /// (built once).
        /// </summary>
        public DBModel GetDBModel()
        {
            // The model is cached only when the provider yields one; otherwise each call tries
            // again.
            if (_model == null && DataProvider != null)
            {
                var providerModel = DataProvider.GetDBModel();
                if (providerModel != null)
                {
                    var model = new DBModel(this);
                    model.MergeWith(providerModel);
                    // The model is assigned only after the merge, so the field never holds a
                    // half-filled model.
                    _model = model;
                }
            }
            return _model;
        }

        public ActiveDatabaseSoftware.ActiveQueryBuilder.QueryBuilder GetQueryBuilder()
        {
            // Each call returns a new query builder with nothing tying it to this connection.
            return new ActiveDatabaseSoftware.ActiveQueryBuilder.QueryBuilder();
        }

        /// <summary>
        /// The connection string of the data provider with the connection's parameters
        /// (Server, Database, UserName, Password and the provider's own) put in.
        /// </summary>
        public string GetConnectionString()
        {
            var template = DataProvider == null ? null : DataProvider.ConnectionString;
            // A null or empty template is returned as it is, so a connection without a provider
            // yields null.
            if (string.IsNullOrEmpty(template)) return template;
            var parameters = new ParameterCollection(this);
            // The parameters are cloned into a new collection, so filling in values below never
            // changes the cached Parameters.
            parameters.AddRange(Parameters.Select(p => p.Clone()).Cast<Parameter>(), true);
            parameters.DefaultUserValues();
            // The credentials go in as parameters named UserName and Password, added when the
            // provider defines none; the password goes in decrypted.
            SetValue(parameters, "UserName", UserName);
            SetValue(parameters, "Password", DecryptedPassword);
            // Without a provider prefix "@" is used, so both {Server} and @Server are replaced by
            // the server value.
            var prefix = string.IsNullOrEmpty(DataProvider.ParameterPrefix) ? "@" : DataProvider.ParameterPrefix;
            var result = template;
            // Longer names are replaced first, so a short name cannot break a longer one: with
            // Server and ServerPort, @ServerPort is filled before @Server could turn it into the
            // server value followed by "Port".
            foreach (var parameter in parameters.OrderByDescending(p => p.Name.Length))
            {
                // A null value becomes empty text; any other is formatted with the invariant
                // culture, so 1.5 stays "1.5" whatever the user's locale.
                var value = parameter.UserValue == null || parameter.UserValue.Value == null ? string.Empty : Convert.ToString(parameter.UserValue.Value, System.Globalization.CultureInfo.InvariantCulture);
                result = result.Replace("{" + parameter.Name + "}", value).Replace(prefix + parameter.Name, value);
            }
            return result;
        }

        private static void SetValue(ParameterCollection parameters, string name, string value)
        {
            var parameter = parameters[name];
            // A missing parameter is created and added, so the credential is still filled in.
            if (parameter == null)
            {
                parameter = new Parameter(name);
                parameters.Add(parameter, true);
            }
            parameter.UserValue.Value = value;
        }

        /// <summary>A new (closed) database connection of the data provider's type.</summary>
        public DbConnection GetDBConnection()
        {
            var provider = DataProvider;
            if (provider == null)
                throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\Connections", "Provider_Not_Specified"), ConnectionNo));
            DbConnection connection;
            var typeName = provider.Type;
            if (string.IsNullOrEmpty(typeName))
            {
                // An empty provider type falls back to an ODBC connection.
                connection = new System.Data.Odbc.OdbcConnection();
            }
            else
            {
                Type type = null;
                if (!string.IsNullOrEmpty(provider.Assembly))
                {
                    // When the provider names an assembly, the type is looked up there first,
                    // ignoring case and returning null instead of throwing.
                    type = Assembly.Load(provider.Assembly).GetType(typeName, false, true);
                }
                // When there is no assembly, or the type is not found in it, the name is resolved
                // through Type.GetType.
                type = type ?? System.Type.GetType(typeName, false, true);
                if (type == null)
                {
                    // A name that still cannot be resolved is taken as a provider invariant name
                    // registered with DbProviderFactories; GetFactory throws when it is not
                    // registered.
                    var factory = DbProviderFactories.GetFactory(typeName);
                    connection = factory.CreateConnection();
                }
                else
                {
                    // The type needs a public parameterless constructor and must derive from
                    // DbConnection, or the creation or the cast throws.
                    connection = (DbConnection)Activator.CreateInstance(type);
                }
            }
            // The connection is returned closed; Open opens it.
            connection.ConnectionString = GetConnectionString();
            return connection;
        }

        /// <summary>Opens a database connection; a failure is told through ConnectionError first.</summary>
        internal void Open(DbConnection connection)
        {
            try
            {
                // A connection that is already open is left as it is, but still marks this
                // connection valid.
                if (connection.State != ConnectionState.Open) connection.Open();
                IsValid = true;
            }
            catch (Exception ex)
            {
                // IsValid turns false before the handlers run, so they see the failure.
                IsValid = false;
                var args = new ExceptionEventArgs(ex);
                // The handler is copied to a local, so an unsubscribe on another thread cannot
                // null it between the check and the call.
                var handler = ConnectionError;
                if (handler != null) handler(this, args);
                // When a handler sets Handled, the method returns normally even though the
                // connection did not open.
                if (!args.Handled) throw;
            }
        }

        /// <summary>Opens (and keeps) one connection, so later queries find the pool warm.</summary>
        public void OpenPool()
        {
            OpenPool(1);
        }

        public void OpenPool(int poolSize)
        {
            lock (_pool)
            {
                // Tops the pool up to poolSize: a pool already that size or larger is left alone,
                // and a size of 0 or less opens nothing.
                while (_pool.Count < poolSize)
                {
                    var connection = GetDBConnection();
                    Open(connection);
                    // When Open throws, the connection is not added; when a handler marks the
                    // failure handled, the unopened connection is still added and the loop carries
                    // on.
                    _pool.Add(connection);
                }
            }
        }

        public void ClosePool()
        {
            lock (_pool)
            {
                // Every pooled connection is disposed, which closes it, and the list is emptied so
                // a later OpenPool builds it again.
                foreach (var connection in _pool) connection.Dispose();
                _pool.Clear();
            }
        }

        public override string ToString()
        {
            // Number 3 with the description Sales gives "3 - Sales"; with no description it gives
            // just "3".
            return string.IsNullOrEmpty(Description) ? ConnectionNo.ToString() : ConnectionNo + " - " + Description;
        }
    }
}
