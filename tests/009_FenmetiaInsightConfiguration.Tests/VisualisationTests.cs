/*
 * Checks that the ribbon button XML stays well-formed when the name and label hold "&". Parsing
 * would fail on a raw ampersand, and the parsed attributes must give back the original text.
 */
using System.Xml.Linq;
using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    public class VisualisationTests
    {
        [Fact]
        public void Ribbon_item_keeps_an_ampersand_in_name_and_label()
        {
            var visualisation = new Visualisation(new VisualisationInfo { Name = "R&D", DisplayName = "R&D costs" });

            var item = XElement.Parse(visualisation.RibbonButtonXML);

            Assert.Equal("R&D", (string)item.Attribute("id"));
            Assert.Equal("R&D costs", (string)item.Attribute("label"));
        }
    }
}
