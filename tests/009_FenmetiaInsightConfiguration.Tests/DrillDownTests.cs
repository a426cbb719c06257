/*
 * Checks how GetCompareDrilldown merges two drilldowns: which columns the result holds and which
 * description it keeps. The constructor reloads the test configuration before each test.
 */
using System.Linq;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    [Collection("Configuration")]
    public class DrillDownTests
    {
        public DrillDownTests()
        {
            TestConfiguration.Load();
        }

        /// <summary>
        /// Wraps the given columns in a drilldown named "Sales", so both sides of a compare share
        /// that name.
        /// </summary>
        private static DrillDown Drilldown(params ColumnInfo[] columns)
        {
            return new DrillDown(new DrilldownInfo { Name = "Sales", Columns = columns });
        }

        [Fact]
        public void Compare_drilldown_takes_a_value_column_that_the_first_drilldown_lacks()
        {
            var drill1 = Drilldown(new ColumnInfo { Name = "Account", CompareType = CompareType.Key });
            var drill2 = Drilldown(
                new ColumnInfo { Name = "Account", CompareType = CompareType.Key },
                new ColumnInfo { Name = "Budget", CompareType = CompareType.Value });

            var compare = DrillDown.GetCompareDrilldown(drill1, drill2);

            // Account is a key column in both drilldowns and appears only once; the value column
            // that only the second drilldown has comes through with "2" added to its name.
            Assert.Equal(new[] { "Account", "Budget2" }, compare.Columns.Select(c => c.Name));
        }

        [Fact]
        public void Compare_drilldown_keeps_the_first_description_when_the_second_has_none()
        {
            var drill1 = new DrillDown(new DrilldownInfo { Name = "Sales", Description = "Sales by account" });

            // The second drilldown is built with no columns and has no description.
            var compare = DrillDown.GetCompareDrilldown(drill1, Drilldown());

            Assert.Equal("Sales by account", compare.Description);
        }
    }
}
