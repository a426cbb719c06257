/*
 * Checks reference handling on formula text: a whole-row reference gains a "!" qualifier, and only
 * references to a workbook other than the current one are returned.
 */
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    public class ExcelReferenceManagerTests
    {
        [Fact]
        public void Whole_row_in_a_formula_is_qualified()
        {
            Assert.Equal("=SUM(!1:1)", ExcelReferenceManager.FullyQualifyReference("=SUM(1:1)"));
        }

        [Fact]
        public void Reference_to_another_workbook_beside_the_current_one_is_found()
        {
            var references = ExcelReferenceManager.GetOtherWorkbookReferences("=[Current.xlsx]Sheet1!A1+[Other.xlsx]Sheet1!B2", "Current.xlsx");

            Assert.Equal(new[] { "[Other.xlsx]Sheet1!B2" }, references);
        }
    }
}
