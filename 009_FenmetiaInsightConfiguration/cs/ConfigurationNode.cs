// Base classes and interfaces of the configuration object model (Fenmetia.Insight.Configuration)
// that the first commit's files derive from but did not hold.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Reflection;
    using System.Xml.Serialization;

    /// <summary>Any node of a configuration tree: it can tell its examples, remarks and parents.</summary>
    public interface IConfigurationNode
    {
        ExampleInfo[] Examples { get; }
        RemarkInfo[] Remarks { get; }
        IConfigurationNode Parent { get; }
        T GetParent<T>() where T : IConfigurationNode;
    }

    public interface INamedConfigurationNode : IConfigurationNode, ICloneable
    {
        string Name { get; set; }
        bool Extension { get; }
        void MergeWith(INamedConfigurationNode item);
    }

    /// <summary>
    /// Base of every configuration node. The parent is held weakly, as in ConfigurationNodeCollection,
    /// so a node does not keep its owner alive.
    /// </summary>
    public class ConfigurationNode : IConfigurationNode, ICloneable
    {
        private WeakReference<IConfigurationNode> _parent = new WeakReference<IConfigurationNode>(null);

        [XmlElement("Example")]
        public ExampleInfo[] Examples { get; set; }

        [XmlElement("Remark")]
        public RemarkInfo[] Remarks { get; set; }

        [XmlIgnore]
        public IConfigurationNode Parent
        {
            get
            {
                IConfigurationNode target;
                _parent.TryGetTarget(out target);
                return target;
            }
        }

        public virtual void SetParent(IConfigurationNode value)
        {
            _parent = new WeakReference<IConfigurationNode>(value);
        }

        public T GetParent<T>() where T : IConfigurationNode
        {
            return (T)GetParent(typeof(T), Parent);
        }

        public IConfigurationNode GetParent(Type type)
        {
            return GetParent(type, Parent);
        }

        /// <summary>
        /// The first of node and its ancestors that is of the given type, or null.
        /// </summary>
        public static IConfigurationNode GetParent(Type type, IConfigurationNode node)
        {
            var seen = new HashSet<IConfigurationNode>();
            while (node != null && seen.Add(node))
            {
                if (type.IsInstanceOfType(node)) return node;
                node = ParentOf(node);
            }
            return null;
        }

        private static IConfigurationNode ParentOf(IConfigurationNode node)
        {
            if (node is ConfigurationNode) return ((ConfigurationNode)node).Parent;
            // Collections keep their parent in a non-public property.
            var property = node.GetType().GetProperty("Parent", BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            return property == null ? null : property.GetValue(node, null) as IConfigurationNode;
        }

        object ICloneable.Clone()
        {
            return this.MemberwiseClone();
        }
    }

    /// <summary>A remark on a configuration object (inner text of a Remark element).</summary>
    public class RemarkInfo
    {
        [XmlText]
        public string Text { get; set; }
    }

    /// <summary>A named value, as used in an object's Options.</summary>
    public class NameValueConfigurationNode : NamedConfigurationNode
    {
        public NameValueConfigurationNode() { }

        public NameValueConfigurationNode(string name, string value) : base(name)
        {
            Value = value;
        }

        [XmlAttribute]
        public string Value { get; set; }
    }

    /// <summary>Marks a property the design tool does not show.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Class, AllowMultiple = false)]
    public sealed class StudioIgnoreAttribute : Attribute
    {
    }

    /// <summary>A node of a tree of T (see Tree).</summary>
    public class TreeNode<T>
    {
        private readonly List<TreeNode<T>> _children = new List<TreeNode<T>>();

        public T Data { get; set; }

        public TreeNode<T> Parent { get; private set; }

        public IEnumerable<TreeNode<T>> Children
        {
            get { return _children; }
        }

        public TreeNode<T> AddChildNode(T data)
        {
            var node = new TreeNode<T> { Data = data, Parent = this };
            _children.Add(node);
            return node;
        }
    }

    /// <summary>A list that disposes the items it holds when it is disposed.</summary>
    public class DisposableList<T> : List<T>, IDisposable
    {
        public DisposableList() { }

        public DisposableList(IEnumerable<T> items) : base(items) { }

        public void Dispose()
        {
            foreach (var item in this.OfType<IDisposable>())
            {
                item.Dispose();
            }
            Clear();
        }
    }
}
