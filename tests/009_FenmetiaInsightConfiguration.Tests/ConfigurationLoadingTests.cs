/*
 * Checks that loading the test configuration fills ConfigurationManager.Instance with data
 * providers, connections, lists, functions and workbook upgrade sections, and that watching the
 * configuration folder raises FileChanged when a file there is written. Each test first calls
 * TestConfiguration.Load, and the class sits in the "Configuration" collection, so xUnit runs it
 * one test at a time with the other tests of that collection, which use the same static manager
 * and event.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    [Collection("Configuration")]
    public class ConfigurationLoadingTests
    {
        [Fact]
        public void Reset_loads_providers_connections_typed_files_and_archives()
        {
            TestConfiguration.Load();
            var configuration = ConfigurationManager.Instance;

            Assert.NotNull(configuration.DataProviderInfos["PostgreSQL"]);
            // Single throws unless exactly one connection was loaded, so this also checks the
            // connection count.
            Assert.Equal(1, configuration.ConnectionInfos.Single().ConnectionNo);
            // The list comes from the configuration folder, its extension from the archive.
            Assert.Equal("All customers", configuration.Lists("Customers").DisplayName);
            Assert.NotNull(configuration.FunctionInfos["BALANCE"]);
        }

        [Fact]
        public void Workbook_upgrade_sections_are_read_with_their_maps_and_messages()
        {
            TestConfiguration.Load();
            var upgrades = ConfigurationManager.Instance.WorkbookUpgrades;

            Assert.Equal("Customers", upgrades.GetEnabledConversionMaps().Single().To);
            Assert.Equal("Migrate the old objects?", upgrades.FindMessage("MigrateObjects").Text);
        }

        [Fact]
        public void Watched_configuration_file_change_raises_FileChanged()
        {
            TestConfiguration.Load();
            // The event may fire on another thread after the write returns, so the test waits up
            // to ten seconds on this signal instead of checking at once.
            using (var changed = new ManualResetEventSlim())
            {
                ConfigurationManager.FileChangedEventHandler handler = (sender, e) => changed.Set();
                ConfigurationManager.FileChanged += handler;
                try
                {
                    ConfigurationManager.WatchFiles(true);
                    File.WriteAllText(Path.Combine(TestConfiguration.ConfigPath, "Customers.list"), TestConfiguration.ListXml);

                    Assert.True(changed.Wait(TimeSpan.FromSeconds(10)));
                }
                finally
                {
                    // Watching is turned off and the handler removed even when the wait fails, so
                    // later tests do not get events from this test's watcher or handler.
                    ConfigurationManager.WatchFiles(false);
                    ConfigurationManager.FileChanged -= handler;
                }
            }
        }
    }
}
