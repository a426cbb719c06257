/*
 * Builds a password-protected .con file in memory and checks that it loads its connections, and
 * that an encrypted section cannot be read with a different password. The XML comes from
 * serializing a RootInfo whose encrypted sections were sealed with SetData. That XML is then
 * handed to TestConfiguration.Load in place of the plain connections file.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    [Collection("Configuration")]
    public class EncryptionTests
    {
        /// <summary>
        /// Returns the serialized RootInfo holding one PostgreSQL connection, with every section
        /// sealed under the given password.
        /// </summary>
        private static string EncryptedConnectionsXml(string password)
        {
            var connections = new ConfigurationNodeCollection<ConnectionInfo>
            {
                new ConnectionInfo { ConnectionNo = 1, DataProviderName = "PostgreSQL", Server = "127.0.0.1", Database = "insight" }
            };
            var root = new RootInfo
            {
                Password = new PasswordInfo { DecryptedPassword = password },
                EncryptedConnections = new EncryptedDataCollection<ConnectionInfo>(),
                EncryptedLicenses = new EncryptedDataCollection<LicenseInfo>(),
                EncryptedFilePaths = new EncryptedDataCollection<FilePathInfo>(),
                EncryptedFeatures = new EncryptedDataCollection<FeatureInfo>(),
            };
            root.EncryptedConnections.SetData(connections, password);
            // The license, file path and feature sections are sealed too, each with an empty
            // collection.
            root.EncryptedLicenses.SetData(new ConfigurationNodeCollection<LicenseInfo>(), password);
            root.EncryptedFilePaths.SetData(new ConfigurationNodeCollection<FilePathInfo>(), password);
            root.EncryptedFeatures.SetData(new ConfigurationNodeCollection<FeatureInfo>(), password);
            using (var writer = new StringWriter())
            {
                new XmlSerializer(typeof(RootInfo)).Serialize(writer, root);
                return writer.ToString();
            }
        }

        [Fact]
        public void Password_protected_con_file_loads_its_encrypted_connections()
        {
            var xml = EncryptedConnectionsXml("secret");

            TestConfiguration.Load(xml);

            // The database name must not appear as plain text in the file, yet must come back once
            // the file is loaded.
            Assert.DoesNotContain("insight", xml);
            Assert.Equal("insight", ConfigurationManager.Instance.ConnectionInfos.Single().Database);
        }

        [Fact]
        public void Encrypted_section_does_not_open_with_another_password()
        {
            var section = new EncryptedDataCollection<ConnectionInfo>();
            section.SetData(new ConfigurationNodeCollection<ConnectionInfo> { new ConnectionInfo { ConnectionNo = 1 } }, "secret");

            // Any exception type passes, so only the fact that reading fails is checked.
            Assert.ThrowsAny<Exception>(() => section.GetData("other"));
        }
    }
}
