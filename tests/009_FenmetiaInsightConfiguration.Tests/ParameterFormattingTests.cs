/*
 * Checks the runtime parameters of the Customers list: format strings filled from a row and a
 * parameter, a formula default, an argument overriding a default, and a query that refers to a
 * parameter in array form. Each test starts the Excel fixture first and reloads the configuration,
 * so the parameters are built from ListXml.
 */
using System.Linq;
using Fenmetia.Insight.Interfaces.Excel;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    [Collection("Configuration")]
    public class ParameterFormattingTests
    {
        public ParameterFormattingTests()
        {
            ExcelFixture.Start();
            TestConfiguration.Load();
        }

        [Fact]
        public void Format_string_takes_field_and_parameter_values()
        {
            var list = ConfigurationManager.Instance.Lists("Customers");
            var connection = ConnectionManager.GetConnection(1);
            var parameters = ParameterCollection.CreateRuntimeParameters(list, connection);
            var table = new System.Data.DataTable();
            table.Columns.Add("name");
            table.Rows.Add("Alpha Ltd");

            // Field placeholders are turned into index form using the field list and the
            // parameters. The result is then filled from row 0 of the table and from the Region
            // default "North".
            var indexBased = FormatStringManager.GetIndexBasedFormatString("{name} in {@Region}", new[] { "name" }, parameters, connection.DataProvider);
            var text = FormatStringManager.ResolveIndexBasedFormatString(indexBased, table, 0, parameters, DataType.String);

            Assert.Equal("Alpha Ltd in North", text);
        }

        [Fact]
        public void Formula_default_is_evaluated()
        {
            var list = ConfigurationManager.Instance.Lists("Customers");
            var connection = ConnectionManager.GetConnection(1);

            var parameters = ParameterCollection.CreateRuntimeParameters(list, connection);

            // The default "=2*21" is evaluated as a formula, which gives 42 as a double.
            Assert.Equal(42d, parameters["Top"].QueryValue);
        }

        [Fact]
        public void Argument_overrides_the_parameter_default()
        {
            var list = ConfigurationManager.Instance.Lists("Customers");
            var connection = ConnectionManager.GetConnection(1);
            // The single argument "South" lands on Region, the list's first parameter.
            var arguments = ExcelProviders.Application.CreateArgumentCollection(new object[] { "South" });

            var parameters = ParameterCollection.CreateRuntimeParameters(list, connection, arguments);

            Assert.Equal("South", parameters["Region"].QueryValue);
        }

        [Fact]
        public void Array_form_of_a_parameter_is_used_by_a_query_on_a_case_insensitive_provider()
        {
            var list = ConfigurationManager.Instance.Lists("Customers");
            var connection = ConnectionManager.GetConnection(1);
            var parameters = ParameterCollection.CreateRuntimeParameters(list, connection);

            // The query names @RegionArray rather than @Region, yet Region still counts as used.
            var used = parameters.GetParametersUsedByQuery(new Query("SELECT name FROM customers WHERE region = ANY(@RegionArray)"), connection);

            Assert.Contains(parameters["Region"], used);
        }
    }
}
