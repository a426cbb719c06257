/*
 * Checks that cloning a filter collection keeps each filter findable by its column alias, here
 * "Area" on column "region".
 */
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    public class FilterItemCollectionTests
    {
        [Fact]
        public void Clone_keeps_the_column_alias_of_each_filter()
        {
            var filters = new FilterItemCollection(new[] { new FilterItem(new DBColumn("region", null, null), "Area", null) });

            var clone = (FilterItemCollection)filters.Clone();

            Assert.NotNull(clone.GetByColumnAlias("Area"));
        }
    }
}
