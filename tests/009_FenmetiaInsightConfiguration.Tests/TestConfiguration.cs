/*
 * Writes a complete configuration into a new temporary folder, points the registry values at it,
 * then reloads the configuration and the connection, list and function managers. Tests call Load
 * from their constructors, so every test gets its own folder and a freshly reset
 * ConfigurationManager. EncryptionTests passes its own .con text in place of ConnectionsXml. The
 * XML constants are the file contents: providers, connections, a list and an upgrade definition. A
 * function and a list extension are packed into the .xdfx archive.
 */
using System;
using System.IO;
using Ionic.Zip;

namespace Fenmetia.Insight.Configuration.Tests
{
    /// <summary>
    /// A configuration on disk as an installation has it: the providers file, the .con file, a
    /// configuration folder of typed files and an .xdfx archive in the install folder; the registry
    /// values point at them.
    /// </summary>
    internal static class TestConfiguration
    {
        /// <summary>
        /// One PostgreSQL provider over Npgsql. Its connection string placeholders take the
        /// connection's server, database and credentials, and its one model describes the customers
        /// table that QueryBuildingTests reads.
        /// </summary>
        public const string ProvidersXml = @"<RootInfo>
  <DataProviders>
    <DataProvider Name=""PostgreSQL"" Description=""PostgreSQL"" Type=""Npgsql.NpgsqlConnection"" Assembly=""Npgsql""
                  ConnectionString=""Host=@Server;Database=@Database;Username=@UserName;Password=@Password"" ParameterPrefix=""@"">
      <Models>
        <Model Name=""Sales"" DefaultSchema=""public"">
          <DataTables>
            <DataTable Name=""customers"" Schema=""public"" TableName=""customers"">
              <DataColumns>
                <DataColumn Name=""customer_id"" DataType=""Number"" />
                <DataColumn Name=""name"" DataType=""String"" />
                <DataColumn Name=""region"" DataType=""String"" />
                <DataColumn Name=""balance"" DataType=""Number"" />
              </DataColumns>
            </DataTable>
          </DataTables>
        </Model>
      </Models>
    </DataProvider>
  </DataProviders>
</RootInfo>";

        public const string ConnectionsXml = @"<RootInfo>
  <Connections>
    <Connection ConnectionNo=""1"" DataProviderName=""PostgreSQL"" Description=""Sample"" Server=""127.0.0.1"" Database=""insight"" />
  </Connections>
</RootInfo>";

        /// <summary>
        /// Region defaults to "North"; Top has a formula default, which ParameterFormattingTests
        /// expects to evaluate to 42.
        /// </summary>
        public const string ListXml = @"<RootInfo>
  <Lists>
    <List Name=""Customers"" DisplayName=""Customers"" ConnectionNo=""1"">
      <Query><QueryText>SELECT name FROM customers WHERE region = @Region ORDER BY name</QueryText></Query>
      <Parameters>
        <Parameter Name=""Region"" DefaultValue=""North"" />
        <Parameter Name=""Top"" DataType=""Number"" DefaultValue=""=2*21"" />
      </Parameters>
    </List>
  </Lists>
</RootInfo>";

        public const string FunctionXml = @"<RootInfo>
  <Functions>
    <Function Name=""BALANCE"" ConnectionNo=""1"">
      <Query><QueryText>SELECT balance FROM customers WHERE customer_id = @Id</QueryText></Query>
    </Function>
  </Functions>
</RootInfo>";

        public const string UpgradeXml = @"<RootInfo>
  <WorkbookUpgrade Name=""Version4"" Enabled=""true"">
    <ConversionMaps><Mapping Name=""Customers"" From=""OldCustomers"" To=""Customers"" Type=""List"" Enabled=""true"" /></ConversionMaps>
    <Messages><Message Name=""MigrateObjects"">Migrate the old objects?</Message></Messages>
  </WorkbookUpgrade>
</RootInfo>";

        /// <summary>
        /// Extends the Customers list by name with Extension set, changing only the display name.
        /// </summary>
        public const string ListExtensionXml = @"<RootInfo>
  <Lists>
    <List Name=""Customers"" Extension=""true"" DisplayName=""All customers"" />
  </Lists>
</RootInfo>";

        /// <summary>
        /// Each Load sets this to the new folder it creates.
        /// </summary>
        public static string Folder { get; private set; }

        public static string ConfigPath
        {
            get { return Path.Combine(Folder, "Config"); }
        }

        /// <summary>Writes the files, points the registry at them and loads the configuration.</summary>
        public static void Load(string connectionsXml = ConnectionsXml)
        {
            // A new GUID folder per call keeps tests from seeing each other's files; folders from
            // earlier calls are left on disk.
            Folder = Path.Combine(Path.GetTempPath(), "InsightConfigurationTests", Guid.NewGuid().ToString("N"));
            var configPath = Path.Combine(Folder, "Config");
            Directory.CreateDirectory(configPath);
            File.WriteAllText(Path.Combine(Folder, "Providers.xml"), ProvidersXml);
            File.WriteAllText(Path.Combine(Folder, "Insight.con"), connectionsXml);
            File.WriteAllText(Path.Combine(configPath, "Customers.list"), ListXml);
            File.WriteAllText(Path.Combine(configPath, "Version4.xdf"), UpgradeXml);
            // The function and the list extension live only inside this archive, not in the Config
            // folder.
            using (var zip = new ZipFile())
            {
                zip.AddEntry("Balance.function", FunctionXml);
                zip.AddEntry("CustomersExtension.list", ListExtensionXml);
                zip.Save(Path.Combine(Folder, "Sample.xdfx"));
            }

            RegistryManager.SetValue("ProviderFile", Path.Combine(Folder, "Providers.xml"));
            RegistryManager.SetValue("ConfigurationFile", Path.Combine(Folder, "Insight.con"));
            RegistryManager.SetValue("ConfigPath", configPath);
            RegistryManager.SetValue("InstallPath", Folder);
            // Both are set to null, so these two settings name no file.
            RegistryManager.SetValue("MenuFile", null);
            RegistryManager.SetValue("FeatureFile", null);

            // Reset runs before the managers load from ConfigurationManager, so they see the files
            // this call just wrote.
            ConfigurationManager.Reset();
            ConnectionManager.LoadFromConfigurationManager();
            ListManager.LoadFromConfigurationManager();
            FunctionManager.LoadFromConfigurationManager();
        }
    }
}
