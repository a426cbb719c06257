/*
 * Checks how named nodes merge across a base type and a derived type, and how the name index of
 * NamedConfigurationNodeCollection follows renames.
 */
using System.Reflection;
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

            // Colour exists on both types and is copied; Size exists only on the derived type and
            // is passed over.
            node.MergeWith(new SizedNode("a") { Colour = "red", Size = "L" });

            Assert.Equal("red", ((Node)node).Colour);
        }

        [Fact]
        public void Renaming_a_duplicate_to_a_name_in_use_or_to_null_keeps_the_index()
        {
            var a1 = new Node("a");
            var a2 = new Node("a");
            var b = new Node("b");
            var nodes = new NamedConfigurationNodeCollection<Node> { a1, a2, b };
            // HandleItemRename is non-public, so the test reaches it by reflection and calls it
            // with the old and new name after each Name change.
            var rename = typeof(NamedConfigurationNodeCollection<Node>).GetMethod("HandleItemRename", BindingFlags.Instance | BindingFlags.NonPublic);

            a2.Name = "b";
            rename.Invoke(nodes, new object[] { "a", "b" });
            b.Name = null;
            rename.Invoke(nodes, new object[] { "b", null });

            // After a2 moves onto the taken name "b" and b is renamed to null, "a" still gives a1
            // and "b" gives a2.
            Assert.Same(a1, nodes["a"]);
            Assert.Same(a2, nodes["b"]);
        }
    }
}
