/*
 * Runs the Customers list against connection 1 and checks the rows it returns, and checks that an
 * unknown connection number is refused with its exact message. Each test starts the shared Excel
 * fixture and then rewrites and reloads the whole configuration, so lists and connections come
 * fresh from TestConfiguration.
 */
using System.Data;
using System.Linq;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    [Collection("Configuration")]
    public class ConnectionTests
    {
        public ConnectionTests()
        {
            ExcelFixture.Start();
            TestConfiguration.Load();
        }

        [Fact]
        public void List_query_runs_on_its_connection_with_the_users_credentials_and_parameters()
        {
            var list = ConfigurationManager.Instance.Lists("Customers");
            var connection = ConnectionManager.GetConnection(1);
            // Credentials are set before the query runs, and the password is passed in already
            // encrypted.
            ConnectionManager.SetCredentials(connection, "insight", Encryption.EncryptString("insight"), true);

            var parameters = ParameterCollection.CreateRuntimeParameters(list, connection);
            var executer = new QueryExecuter { Connection = connection, Query = list.Query };
            var table = executer.GetDataTable(parameters, 0, false, 0);

            // The rows are the ones the database holds for the default Region "North", in name
            // order because the list query sorts by name.
            Assert.Equal(new[] { "Alpha Ltd", "Gamma Inc" }, table.Rows.Cast<DataRow>().Select(r => (string)r["name"]));
        }

        [Fact]
        public void Unknown_connection_number_is_refused_with_its_message()
        {
            var error = Assert.Throws<InsightException>(() => ConnectionManager.GetConnection(99));

            Assert.Equal("Connection number 99 is not valid.", error.Message);
        }
    }
}
