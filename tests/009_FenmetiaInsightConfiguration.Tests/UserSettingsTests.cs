/*
 * Saves a connection setting and an automation setting to a new XML file, then reloads them
 * through a second service. It checks that the connection value comes back but is not stored as
 * plain text.
 */
using System;
using System.IO;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    public class UserSettingsTests
    {
        [Fact]
        public void Connection_setting_is_saved_encrypted_and_read_back()
        {
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");
            var service = new UserSettingsService(new UserSettingsRepository(path));
            // Load runs before any Add, while the file does not exist yet.
            service.Load();
            service.AddConnectionSetting(3, "TokenSecret", "s3cr3t-value", EncryptionAlgorithm.Rijndael);
            service.AddAutomationSetting("Mode", "Batch");
            service.Save();

            var reloaded = new UserSettingsService(new UserSettingsRepository(path));
            reloaded.Load();

            Assert.Equal("s3cr3t-value", reloaded.GetConnectionSetting(3, "TokenSecret"));
            Assert.Equal("Batch", reloaded.GetAutomationSetting("Mode"));
            // Settings are kept per connection number, so connection 4 has none.
            Assert.Null(reloaded.GetConnectionSetting(4, "TokenSecret"));
            Assert.DoesNotContain("s3cr3t-value", File.ReadAllText(path));
        }
    }
}
