/*
 * Builds SQL from a table of the provider's data model with SetFields and runs it on connection 1
 * with credentials set.
 */
using System.Data;
using System.Linq;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    [Collection("Configuration")]
    public class QueryBuildingTests
    {
        public QueryBuildingTests()
        {
            ExcelFixture.Start();
            TestConfiguration.Load();
        }

        [Fact]
        public void Fields_and_sort_of_a_table_definition_give_the_sql_that_runs()
        {
            var connection = ConnectionManager.GetConnection(1);
            ConnectionManager.SetCredentials(connection, "insight", Encryption.EncryptString("insight"), true);
            // The table and its columns come from the Sales model in ProvidersXml.
            var table = connection.GetDBModel().GetTable("public", "customers");
            var path = new IDBTable[] { table };
            var name = table.DBColumns["name"];
            var balance = table.DBColumns["balance"];

            // The base query selects region. The given select items replace it with name and
            // balance, sorted by balance descending, as the column check below confirms.
            var sql = ActiveQueryBuilderHelper.SetFields("SELECT customers.region FROM public.customers", connection,
                new QueryItem[] { new SelectItem(name, path), new SelectItem(balance, path) },
                new QueryItem[] { new SortItem(balance, path, "Desc") });

            var executer = new QueryExecuter { Connection = connection, Query = new Query(sql) };
            var result = executer.GetDataTable(new ParameterCollection(), 0, false, 0);
            Assert.Equal(new[] { "name", "balance" }, result.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
            Assert.Equal("Alpha Ltd", result.Rows[0]["name"]);
            // The first row and the row count both depend on the data in the database.
            Assert.Equal(4, result.Rows.Count);
        }
    }
}
