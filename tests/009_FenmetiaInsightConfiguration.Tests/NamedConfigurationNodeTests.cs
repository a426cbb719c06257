using Xunit;

namespace Fenmetia.Insight.Configuration.Tests
{
    public class NamedConfigurationNodeTests
    {
        public class Node : NamedConfigurationNode
        {
            public Node(string name) : base(name) { }

            public string Colour { get; set; }
        }

        public class SizedNode : Node
        {
            public SizedNode(string name) : base(name) { }

            public string Size { get; set; }
        }

        [Fact]
        public void Merging_a_derived_node_takes_the_shared_properties_and_skips_the_others()
        {
            INamedConfigurationNode node = new Node("a");

            node.MergeWith(new SizedNode("a") { Colour = "red", Size = "L" });

            Assert.Equal("red", ((Node)node).Colour);
        }
    }
}
