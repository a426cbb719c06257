using System.Linq;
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
            Assert.Equal(1, configuration.ConnectionInfos.Single().ConnectionNo);
            // The list comes from the configuration folder, its extension from the archive.
            Assert.Equal("All customers", configuration.Lists("Customers").DisplayName);
            Assert.NotNull(configuration.FunctionInfos["BALANCE"]);
        }
    }
}
