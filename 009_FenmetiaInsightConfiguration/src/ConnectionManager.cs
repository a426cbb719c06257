/*
 * Keeps the process-wide set of database connections and a per-connection credentials cache backed
 * by a remote credentials service, and checks connections against licensing and model
 * requirements. A credentials read returns a cached entry first, and on a miss it fetches from the
 * service through the lazily connected CredentialsService property. A write updates the cache and
 * then pushes to the service on a background task. Any service failure nulls the shared proxy so
 * the next access reconnects. Connections are loaded from ConfigurationManager into a shared bag,
 * looked up by number, pool-opened, and tested by running the provider's license query and
 * comparing required models.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenmetia.Insight.Interfaces.Excel;
using System.Data;
using System.Threading.Tasks;
using System.Collections.Concurrent;
using System.Threading;

namespace Fenmetia.Insight.Configuration
{
    public sealed class ConnectionManager
    {
        /// <summary>
        /// The connection-number-invalid message is formatted with an empty string where the number
        /// would go, so it can be shown without naming a connection.
        /// </summary>
        public readonly static string InvalidErrorMessage = string.Format(ResourceHelper.GetString(@"Messages\Connections", "Connection_Num_Invalid"), "");

        /// <summary>
        /// Shared by every static member here; LoadFromConfigurationManager and the Connections
        /// setter replace the whole bag rather than emptying it.
        /// </summary>
        private static ConcurrentBag<Connection> _Connections = new ConcurrentBag<Connection>();

        public static ConcurrentBag<Connection> Connections
        {
            get
            {
                return _Connections;
            }
            set
            {
                // Replaces the reference, so code that read the old bag keeps enumerating the old
                // contents.
                _Connections = value;
            }
        }

        /// <summary>
        /// Local credentials cache keyed by connection number; a key present here stops
        /// GetCredentials from contacting the service.
        /// </summary>
        private static Dictionary<int, Credentials> _credentials = new Dictionary<int, Credentials>();
        /// <summary>
        /// Created on demand by CredentialsService and reset to null after communication failures
        /// or faulted writes, which forces a reconnect on the next access.
        /// </summary>
        private static ICredentialsService _credentialsService;

        /// <summary>
        /// Private so the class is used only through its static members.
        /// </summary>
        private ConnectionManager()
        {
        }

        /// <summary>
        /// Only SQL Server providers are counted (matched case-insensitively via ToLower); every
        /// other provider yields 0, so CheckUserCounts can never reject it.
        /// </summary>
        private static int GetUserCount(Connection connection)
        {
            int userCount = 0;

            string dataProvider = connection.DataProviderName.ToLower();
            switch (dataProvider)
            {
                case "sqlserver":
                    userCount = GetSQLServerUserCount(connection);
                    break;
            }

            return userCount;
        }

        /// <summary>
        /// Counts distinct client host processes whose program name is "Insight BI", using a
        /// separate SqlConnection built from the connection's own connection string.
        /// </summary>
        private static int GetSQLServerUserCount(Connection connection)
        {
            int userCount;

            var sqlConnection =
                new System.Data.SqlClient.SqlConnection();
            try
            {
                sqlConnection.ConnectionString = connection.GetDBConnection().ConnectionString;
                sqlConnection.Open();

                System.Data.SqlClient.SqlCommand command = sqlConnection.CreateCommand();
                // The group by yields no row when no process matches; ExecuteScalar then returns
                // null, which Conversions.ToInteger turns into 0.
                command.CommandText = @"select count(distinct hostprocess) from master.dbo.sysprocesses where program_name = @AppName group by program_name ";
                command.Parameters.AddWithValue("@AppName", "Insight BI");

                userCount = Conversions.ToInteger(command.ExecuteScalar());
            }
            finally
            {
                // The finally block runs even when Open or the query throws, so the SqlConnection
                // is closed and disposed on every path.
                if (sqlConnection.State == ConnectionState.Open)
                {
                    sqlConnection.Close();
                }
                sqlConnection.Dispose();
            }

            return userCount;
        }

        public static void ClearCredentials()
        {
            _credentials.Clear();
        }

        public static void ClearCredentials(IConnection connection)
        {
            ClearCredentials(connection.ConnectionNo);
        }

        /// <summary>
        /// Only a cached entry triggers a clear; an unknown number does nothing locally or
        /// remotely.
        /// </summary>
        public static void ClearCredentials(int connectionNo)
        {
            if (_credentials.ContainsKey(connectionNo))
            {
                _credentials.Remove(connectionNo);
                // The service is told to clear by writing default credentials on a background task
                // that nobody waits for, so this method returns before the service is updated.
                Task.Factory.StartNew(() => CredentialsService.SetCredentials(connectionNo, default(Credentials)));
            }
        }

        public static Task SetCredentials(IConnection connection, string username, string password, bool localOnly)
        {
            return SetCredentials(connection, new Credentials(username, password), localOnly);
        }

        public static Task SetCredentials(IConnection connection, Credentials credentials, bool localOnly)
        {
            return SetCredentials(connection.ConnectionNo, credentials, localOnly);
        }

        /// <summary>
        /// The cache is updated before the service call, so later reads in this process see the new
        /// credentials even if the remote write fails.
        /// </summary>
        public static Task SetCredentials(int connectionNo, Credentials credentials, bool localOnly)
        {
            _credentials[connectionNo] = credentials;

            if (localOnly)
            {
                // Callers that pass localOnly = true get null instead of a Task and must not wait
                // on it.
                return null;
            }

            var task = Task.Factory.StartNew(() => CredentialsService.SetCredentials(connectionNo, credentials));
            // On a faulted write the proxy is dropped, so the next CredentialsService access
            // builds a new connection.
            task.ContinueWith(t => _credentialsService = null, TaskContinuationOptions.OnlyOnFaulted);
            return task;
        }

        /// <summary>
        /// Uses the user name and password stored on the ConnectionInfo itself.
        /// </summary>
        public static void SetCredentials(ConnectionInfo connection, bool localOnly)
        {
            SetCredentials(connection, connection.UserName, connection.Password, localOnly);
        }

        /// <summary>
        /// Pushes credentials to the service and keeps trying until a write succeeds or
        /// retrySeconds pass; returns the last exception instead of throwing, or null.
        /// </summary>
        public static Exception SetCredentials(IConnection connection, Credentials credentials, double retrySeconds)
        {
            // Despite its name this holds the start time; the loop compares time elapsed since it
            // with retrySeconds.
            DateTime endTime = DateTime.UtcNow;
            var task = SetCredentials(connection, credentials, false);
            // With retrySeconds = 0 the loop never runs because elapsed time is never below zero,
            // so only the single final 1 ms wait happens.
            while (task.Status != TaskStatus.RanToCompletion && DateTime.UtcNow.Subtract(endTime).TotalSeconds < retrySeconds)
            {
                Thread.Sleep(1);

                try
                {
                    // Waiting on a faulted task throws AggregateException; the catch then starts a
                    // fresh write, which is how retries happen.
                    task.Wait(1);
                }
                catch (AggregateException)
                {
                    task = SetCredentials(connection, credentials, false);
                }
            }
            try
            {
                // A task still running after this last 1 ms wait leaves task.Exception null, so
                // the method returns null in that case as it does on success.
                task.Wait(1);
                return task.Exception;
            }
            catch (Exception ex)
            {
                return ex;
            }
        }

        /// <summary>
        /// Connects only when no proxy is held; the failure handlers in this class set the field to
        /// null to force this path again.
        /// </summary>
        private static ICredentialsService CredentialsService
        {
            get
            {
                if (_credentialsService == null)
                {
                    _credentialsService =  LicenseServiceHelper.ConnectToCredentialsService();
                }

                return _credentialsService;
            }
        }

        /// <summary>
        /// Passes prompt = true, so a cache miss may ask the service to prompt for credentials.
        /// </summary>
        public static string GetUserName(IConnection connection)
        {
            Credentials credentials;
            credentials = GetCredentials(connection, true);

            return credentials.UserName;
        }

        public static string GetPassword(IConnection connection)
        {
            Credentials credentials;
            credentials = GetCredentials(connection, true);

            // The stored password is encrypted; it is decrypted only when returned here.
            return Encryption.DecryptString(credentials.Password);
        }

        /// <summary>
        /// Retry loop used after a communication failure: each pass waits 1 ms, asks the service,
        /// caches and returns the result.
        /// </summary>
        private static Credentials GetCredentials(IConnection connection, bool prompt, double retrySeconds)
        {
            DateTime endTime = DateTime.UtcNow;
            do
            {
                Thread.Sleep(1);

                try
                {
                    _credentials[connection.ConnectionNo] = CredentialsService.GetCredentials(connection.ConnectionNo, prompt);
                    return _credentials[connection.ConnectionNo];
                }
                catch (System.ServiceModel.CommunicationException)
                {
                    // The broken proxy is dropped so the next pass reconnects through
                    // CredentialsService.
                    _credentialsService = null;

                    // Once more than retrySeconds have passed since the first attempt, the
                    // CommunicationException is rethrown to the caller.
                    if (DateTime.UtcNow.Subtract(endTime).TotalSeconds > retrySeconds)
                    {
                        throw;
                    }
                }
            }
            while (!_credentials.ContainsKey(connection.ConnectionNo));

            return _credentials[connection.ConnectionNo];
        }

        /// <summary>
        /// Cache hits are returned at once; misses follow one of two paths depending on prompt.
        /// </summary>
        public static Credentials GetCredentials(IConnection connection, bool prompt)
        {
            if (!_credentials.ContainsKey(connection.ConnectionNo))
            {
                if (prompt)
                {
                    try
                    {
                        // With prompt the service result is cached, so later calls skip the
                        // service.
                        _credentials[connection.ConnectionNo] = CredentialsService.GetCredentials(connection.ConnectionNo, prompt);
                    }
                    catch (TimeoutException)
                    {
                        // A timeout drops the proxy and falls through to the final return, which
                        // yields empty Credentials when nothing is cached.
                        _credentialsService = null;
                    }
                    catch (System.ServiceModel.CommunicationException)
                    {
                        _credentialsService = null;

                        // A communication failure starts the license service and then retries
                        // through the private overload for about one second.
                        LicenseServiceHelper.StartLicenseService(2);
                        Thread.Sleep(1);

                        return GetCredentials(connection, prompt, 1);
                    }
                }
                else
                {
                    try
                    {
                        // Without prompt the service result is returned but not cached, so each
                        // such call contacts the service again.
                        return CredentialsService.GetCredentials(connection.ConnectionNo, prompt);
                    }
                    catch (System.ServiceModel.CommunicationException)
                    {
                        _credentialsService = null;

                        // A communication failure here starts the license service but does not
                        // retry; the method returns empty Credentials.
                        LicenseServiceHelper.StartLicenseService(.1);
                    }
                }
            }

            // Returns a new empty Credentials object rather than null when no credentials are
            // cached.
            return _credentials.ContainsKey(connection.ConnectionNo) ? _credentials[connection.ConnectionNo] : new Credentials();
        }

        /// <summary>
        /// Forwarded only when a proxy already exists; this method never connects to the service.
        /// </summary>
        public static void SetConnectionFilePath(string path)
        {
            if (_credentialsService != null)
            {
                _credentialsService.SetConnectionFilePath(path);
            }
        }

        /// <summary>
        /// Rebuilds the shared bag from the current configuration; with no ConnectionInfos the bag
        /// stays empty.
        /// </summary>
        public static void LoadFromConfigurationManager()
        {
            _Connections = new ConcurrentBag<Connection>();

            if (ConfigurationManager.Instance.ConnectionInfos != null)
            {
                foreach (var connectionInfo in ConfigurationManager.Instance.ConnectionInfos)
                {
                    var newConn = new Connection(connectionInfo);

                    _Connections.Add(newConn);
                }
            }
        }

        /// <summary>
        /// Marks every loaded connection valid again, so earlier failure flags are cleared.
        /// </summary>
        public static void ClearErrorFlags()
        {
            foreach (var connection in Connections)
            {
                connection.IsValid = true;
            }
        }

        /// <summary>
        /// Returns the connection number for an object: its own ConnectionNo when configured,
        /// otherwise the value of its connection parameter resolved against the arguments.
        /// </summary>
        public static int? GetConnectionNo(XDIFObjectBase xdifObject, IEnumerable<IArgument> arguments)
        {
            object connectionNoValue;

            if (ConfigurationManager.Instance.ConnectionInfos[xdifObject.ConnectionNo] != null)
            {
                connectionNoValue = xdifObject.ConnectionNo;
            }
            else
            {
                Parameter connectionParameter = xdifObject.GetConnectionParameter();
                if (connectionParameter != null)
                {
                    connectionNoValue = xdifObject.Parameters.GetParameterValue(connectionParameter, arguments);
                }
                else
                {
                    // Neither a configured connection nor a connection parameter exists, so the
                    // object cannot name a connection.
                    throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\Connections", "Connection_Param_Invalid"), xdifObject.ConnectionNo));
                }
            }
            // Null or empty resolves to null; otherwise the text is parsed, so "3" gives 3 while
            // non-numeric text makes int.Parse throw FormatException.
            return connectionNoValue == null || connectionNoValue.ToString() == "" ? (int?)null : int.Parse(connectionNoValue.ToString());
        }

        /// <summary>
        /// Gets connection to use by the specified connection number or if they do not specifiy a connection number, then find it by the current active connection number
        /// </summary>
        public static Connection GetConnection(XDIFObjectBase xdifObject, IEnumerable<IArgument> arguments)
        {
            int? connectionNo = GetConnectionNo(xdifObject, arguments);
            // Returns null when no number resolves or when the configuration has no entry for it;
            // a configured number missing from the bag makes GetConnection throw.
            return !connectionNo.HasValue ? (Connection)null : ConfigurationManager.Instance.ConnectionInfos[connectionNo.ToString()] == null ? (Connection)null : GetConnection(connectionNo.Value);
        }

        /// <summary>
        /// Gets the connection object by connection number
        /// </summary>
        /// <param name="connectionNo">The connection no.</param>
        public static Connection GetConnection(int connectionNo)
        {
            // SingleOrDefault throws InvalidOperationException if two loaded connections share the
            // same number.
            Connection item = Connections.Where(item2 => item2.ConnectionNo == connectionNo).SingleOrDefault();

            // An unknown number is an error here rather than a null result.
            return item == null ? throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\Connections", "Connection_Num_Invalid"), connectionNo)) : item;
        }

        /// <summary>
        /// Checks the user counts.
        /// </summary>
        /// <param name="maxUserCount">The max user count.</param>
        public static void CheckUserCounts(int maxUserCount)
        {
            // Stops at the first connection that fails either check.
            foreach (var connection in Connections)
            {
                // Operators.CompareString treats null like an empty string, so a missing provider
                // name also fails here.
                if (Operators.CompareString(connection.DataProviderName, string.Empty, false) == 0)
                {
                    throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\Connections", "Provider_Not_Specified"), connection.ConnectionNo));
                }

                // Only SQL Server connections can exceed the limit, because GetUserCount returns 0
                // for every other provider.
                if (GetUserCount(connection) > maxUserCount)
                {
                    throw new InsightException(ResourceHelper.GetString(@"Messages\Licensing", "Max_Licenses_Exceeded"));
                }
            }
        }

        /// <summary>
        /// Starts one background task per connection and returns immediately; pool failures are not
        /// reported to the caller.
        /// </summary>
        public static void OpenConnectionPools()
        {
            foreach (var conn in Connections)
            {
                // Copied into a local so each task's lambda refers to its own connection.
                var thisConn = conn;
                Task.Factory.StartNew(() => OpenConnectionPool(thisConn)).ContinueWith(t => { }, TaskContinuationOptions.OnlyOnFaulted);
            }
        }

        /// <summary>
        /// Opens the connection pool.
        /// </summary>
        /// <param name="connection">The connection.</param>
        public static void OpenConnectionPool(Connection connection)
        {
            connection.OpenPool();
        }

        /// <summary>
        /// Opens the connection pool.
        /// </summary>
        /// <param name="connection">The connection.</param>
        public static void OpenConnectionPool(Connection connection, int poolSize)
        {
            connection.OpenPool(poolSize);
        }

        /// <summary>
        /// Tests each connection against the user limit of the first license entry, then checks its
        /// models; LicenseInfos must contain at least one entry.
        /// </summary>
        public static void ValidateConnectionsAndModels()
        {
            foreach (var connection in Connections)
            {
                try
                {
                    TestConnection(connection, ConfigurationManager.Instance.LicenseInfos[0].MaxUserCount);

                    CheckModelsExist(connection);
                }
                catch (AggregateException exFlat)
                {
                    Exception ex = exFlat.Flatten().InnerException;

                    // A database error clears the cached credentials so the next use fetches or
                    // prompts for them again.
                    if (ex is System.Data.Common.DbException)
                    {
                        ClearCredentials(connection);
                    }

                    throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\Connections", "Connection_Failed"), connection.ConnectionNo, connection.Description, connection.DataProvider.Description), ex);
                }
            }
        }

        /// <summary>
        /// int.MaxValue as the limit means the user count can never make the test fail.
        /// </summary>
        public static void TestConnection(Connection connection)
        {
            TestConnection(connection, int.MaxValue);
        }

        public static void TestConnection(Connection connection, int maxUserCount)
        {
            // A pool of one connection is opened before the license query runs against it.
            OpenConnectionPool(connection, 1);
            ValidateConnection(connection, maxUserCount);
        }

        /// <summary>
        /// Stores the supplied credentials on the connection object before testing, so they stay on
        /// it afterwards.
        /// </summary>
        public static void TestConnection(Connection connection, string userName, string password)
        {
            connection.UserName = userName;
            connection.DecryptedPassword = password;

            TestConnection(connection);
        }

        /// <summary>
        /// Validates the connection.
        /// </summary>
        /// <param name="connection">The connection.</param>
        public static void ValidateConnection(Connection connection, int maxUserCount)
        {
            if (connection.DataProviderName == null || string.IsNullOrWhiteSpace(connection.DataProviderName))
            {
                throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\Connections", "Provider_Not_Specified"), connection.ConnectionNo));
            }

            IDataProvider dataProvider = connection.DataProvider;
            IQuery providerQuery = dataProvider.ProviderQuery;
            // A provider without a license query passes validation with no database round trip.
            if (providerQuery != null)
            {
                QueryExecuter queryExecuter = new QueryExecuter();
                queryExecuter.Connection = connection;
                queryExecuter.Query = new Query(providerQuery, true);

                // The query sees the connection's parameters with default user values, plus
                // MaxUserCount and AppName, with configured substitutions applied last.
                ParameterCollection parameters = new ParameterCollection(dataProvider, connection.Parameters);
                parameters.DefaultUserValues();

                var userCountParameter = new Parameter("MaxUserCount");
                userCountParameter.UserValue.Value = maxUserCount;
                parameters.Add(userCountParameter, true);

                var appNameParameter = new Parameter("AppName");
                appNameParameter.UserValue.Value = ConfigurationManager.Instance.AppAndCustomerName;
                parameters.Add(appNameParameter, true);

                parameters.SetQueryValues(ConfigurationManager.Instance.SubstitutionInfos);

                // CloseConnection closes the database connection when the reader is disposed at
                // the end of the using block.
                using (IDataReader reader = queryExecuter.GetDataReader(parameters, CommandBehavior.CloseConnection))
                {
                    bool licenseOK = false;
                    // With no rows licenseOK stays false, so an empty result counts as a failure.
                    if (reader.Read())
                    {
                        // A numeric first column passes when nonzero (0 fails, 5 passes); other
                        // values go through bool.TryParse, so "true" passes and "yes" fails.
                        if (Versioned.IsNumeric(reader[0]))
                        {
                            licenseOK = Conversions.ToDouble(reader[0]) != 0;
                        }
                        else
                        {
                            bool.TryParse(reader[0].ToString(), out licenseOK);
                        }
                    }

                    if (!licenseOK)
                    {
                        string message = ResourceHelper.GetString(@"Messages\Licensing", "Max_Licenses_Exceeded");

                        // A string in the second column replaces the default license message in
                        // the inner exception.
                        if (reader.FieldCount > 1 && reader[1] is string)
                        {
                            message = Conversions.ToString(reader[1]);
                        }
                        throw new InsightException(string.Format(ResourceHelper.GetString(@"Messages\Connections", "Connection_Failed"), connection.ConnectionNo, connection.Description, connection.DataProvider.Description), new InsightException(message));
                    }
                }
            }
        }

        /// <summary>
        /// Compares the model names the provider needs with the names of the configured database
        /// models and throws if any are absent.
        /// </summary>
        private static void CheckModelsExist(Connection connection)
        {
            if (connection.DataProvider.Models != null)
            {
                var neededModels = connection.DataProvider.Models.Select(item => item.Name);
                var models = ConfigurationManager.Instance.DBModels.Select(item => item.Name);

                // Except also removes duplicates, so a model listed twice is reported once.
                var missingModels = neededModels.Except(models);

                if (missingModels.Any())
                {
                    // With needed A, B, C and only B configured this gives "A', 'C", and the
                    // format wraps it as "The models 'A', 'C' are missing."
                    string missingModelsString = string.Join("', '", missingModels);

                    string error = "";
                    if (missingModels.Count() > 1)
                    {
                        error = "The models '{0}' are missing.";
                    }
                    else
                    {
                        error = "The model '{0}' is missing.";
                    }

                    throw new InsightException(string.Format(error, missingModelsString));
                }
            }
        }

        /// <summary>
        /// Builds the parameter set for a connection: its own parameters updated from the
        /// provider's definitions, the provider parameters it lacks, and three fixed entries at the
        /// end.
        /// </summary>
        public static NamedConfigurationNodeCollection<ParameterBaseInfo> MergeParameters(IConnection connection, IDataProvider dataProvider)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            else if (dataProvider == null)
            {
                throw new ArgumentNullException("dataProvider");
            }

            var neededParameters = new NamedConfigurationNodeCollection<ParameterBaseInfo>();

            if (dataProvider.Parameters != null)
            {
                if (dataProvider.Parameters.Any())
                {
                    if (connection.Parameters != null)
                    {
                        neededParameters.AddRange(connection.Parameters.OfType<ParameterBaseInfo>(), true);
                    }

                    var availableParameters = new ParameterCollection(dataProvider, dataProvider.Parameters);

                    // Walks backwards so RemoveAt does not shift the indexes that have not been
                    // visited yet.
                    for (int i = neededParameters.Count - 1; i >= 0; i += -1)
                    {
                        if (availableParameters.Contains(neededParameters[i].Name))
                        {
                            var availableParameter = availableParameters[neededParameters[i].Name];

                            // The provider's definition supplies display name, required, visible
                            // and save location, while the connection's own values stay.
                            neededParameters[i].DisplayName = availableParameter.DisplayName;
                            neededParameters[i].Required = availableParameter.Required;
                            neededParameters[i].Visible = availableParameter.Visible;
                            neededParameters[i].SaveLocation = availableParameter.SaveLocation;
                        }
                        else
                        {
                            neededParameters.RemoveAt(i);
                        }
                    }

                    foreach (ParameterBaseInfo parameter in dataProvider.Parameters)
                    {
                        // Name matching follows the provider's case sensitivity, so with a
                        // case-insensitive provider "Server" and "server" count as one.
                        if (!neededParameters.Contains(parameter.Name, dataProvider.CaseSensitive))
                        {
                            neededParameters.Add(parameter, true);
                        }
                    }

                    foreach (var parameter in neededParameters)
                    {
                        // Locally saved parameters start empty and take the value stored for this
                        // connection and name in the configuration file, if there is one.
                        if (parameter.SaveLocation == SaveLocation.Local)
                        {
                            parameter.DefaultValue = "";

                            LocalUserParameter localParameter = LocalUserParameterHelper.GetLocalUserParameter(RegistryManager.ConfigurationFile, connection.ConnectionNo, parameter.Name);
                            if (localParameter != null)
                            {
                                parameter.DefaultValue = localParameter.Value;
                            }
                        }
                    }
                }
            }

            // These must be added last to guarantee connection values are overridden after dbconfig.config file is read in
            neededParameters.Add(new ParameterBaseInfo { Name = "Database", DefaultValue = connection.Database, Required = System.Xml.XmlConvert.ToString(false) }, true);
            // XmlConvert.ToString(false) gives "false", so these fixed entries are not required.
            neededParameters.Add(new ParameterBaseInfo { Name = "Server", DefaultValue = connection.Server, Required = System.Xml.XmlConvert.ToString(false) }, true);
            neededParameters.Add(new ParameterBaseInfo { Name = "WindowsUserName", DefaultValue = System.Security.Principal.WindowsIdentity.GetCurrent().Name, Required = System.Xml.XmlConvert.ToString(false) }, true);

            // Sort parameters by their index
            var sortedParameters = new SortedDictionary<int, ParameterBaseInfo>();
            // Each parameter is keyed by its position as found by name, and the collection is then
            // rebuilt in ascending key order.
            foreach (var parameter in neededParameters)
            {
                sortedParameters.Add(neededParameters.IndexOf(parameter.Name), parameter);
            }

            neededParameters.Clear();
            neededParameters.AddRange(sortedParameters.Values, true);

            return neededParameters;
        }

        /// <summary>
        /// Deferred: each enumeration of the result creates new Connection objects.
        /// </summary>
        public static IEnumerable<Connection> ConvertToConnections(IEnumerable<ConnectionInfo> connectionInfos)
        {
            return connectionInfos.Select(item => new Connection(item));
        }

        /// <summary>
        /// A null filter keeps everything; otherwise a connection passes on an exact match, or when
        /// its type is set and is one of the filter's flags.
        /// </summary>
        private static IEnumerable<ConnectionInfo> FilterConnectionInfos(IEnumerable<ConnectionInfo> connectionInfos, AuthenticationType? filter)
        {
            var connections = connectionInfos;
            if (filter.HasValue)
            {
                // For example a filter of two flags combined keeps a connection with either flag,
                // while a NotSet connection passes only if the filter itself equals NotSet.
                connections = from connection in connectionInfos where (filter == connection.AuthenticationType) || (connection.AuthenticationType != AuthenticationType.NotSet & filter.Value.HasFlag(connection.AuthenticationType)) select connection;
            }
            return connections;
        }

        public static IEnumerable<Connection> GetConnections(string configurationFile)
        {
            return GetConnections(configurationFile, null);
        }

        /// <summary>
        /// Returns an empty list when the file is not found; the result is a materialized list, so
        /// Connection objects are created once.
        /// </summary>
        public static IEnumerable<Connection> GetConnections(string configurationFile, AuthenticationType? authenticationFilter)
        {
            List<Connection> connections = new List<Connection>();
            ConfigurationFile file = ConfigurationManager.GetConfigurationFile(configurationFile, true);

            IEnumerable<ConnectionInfo> connectionInfos;
            if (file != null)
            {
                // A root without a password keeps its connections in plain form; otherwise they
                // are read from the encrypted section.
                if (file.RootInfo.Password == null)
                {
                    if (file.RootInfo.Connections != null)
                    {
                        connectionInfos = FilterConnectionInfos(file.RootInfo.Connections, authenticationFilter);

                        connections.AddRange(ConvertToConnections(connectionInfos));
                    }
                }
                else
                {
                    if (file.RootInfo.EncryptedConnections != null)
                    {
                        string password = file.RootInfo.Password.DecryptedPassword;

                        // The decrypted root password is the key for reading the encrypted
                        // connection data.
                        connectionInfos = file.RootInfo.EncryptedConnections.GetData(password);
                        connectionInfos = FilterConnectionInfos(connectionInfos, authenticationFilter);

                        connections.AddRange(ConvertToConnections(connectionInfos));
                    }
                }
            }

            return connections;
        }
    }
}
