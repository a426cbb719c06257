/*
 * Adds a name, an Extension flag and reflection-based merging to a configuration node. MergeWith
 * walks the other node's public writable properties and copies each non-blank value onto the
 * matching property here. Nested named nodes are merged in place, and node values are converted to
 * the target property type through a constructor. ValidateMerge then re-reads the same properties
 * and throws if any value did not land. Equality and hash codes use only the runtime type and
 * Name, ArePropertiesEqual compares property values, and Clone makes a shallow copy.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public class NamedConfigurationNode : ConfigurationNode, INamedConfigurationNode
    {
        private string _name;
        private bool _Extension;
        private int _Order;

        internal NamedConfigurationNode()
        {
        }

        protected NamedConfigurationNode(string name)
            : this()
        {
            _name = name;
        }

        /// <summary>
        /// Copies only Name and Extension from item; every other property keeps its default.
        /// </summary>
        internal NamedConfigurationNode(INamedConfigurationNode item)
            : this(item.Name)
        {
            //Duplicate common properties
            this.Extension = item.Extension;
        }

        /// <summary>
        /// Falls back to the base ToString when Name is null or empty.
        /// </summary>
        public override string ToString()
        {
            if (string.IsNullOrEmpty(this.Name))
            {
                return base.ToString();
            }
            else
            {
                return this.Name;
            }
        }

        [System.Xml.Serialization.XmlAttribute]
        public virtual string Name
        {
            get
            {
                return _name;
            }
            set
            {
                _name = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute]
        [DefaultValue(false)]
        public bool Extension
        {
            get
            {
                return _Extension;
            }
            set
            {
                _Extension = value;
            }
        }

        /// <summary>
        /// Reuses fromProperty when this node has the same runtime type. Otherwise it finds a
        /// public instance property of the same name on this type, ignoring case, so "name" on one
        /// type matches "Name" on another. Returns null when there is none, and callers then skip
        /// the property.
        /// </summary>
        protected System.Reflection.PropertyInfo GetEquivalentProperty(System.Reflection.PropertyInfo fromProperty, Type fromType)
        {
            if (this.GetType().Equals(fromType))
            {
                return fromProperty;
            }
            else
            {
                return this.GetType().GetProperty(
                    fromProperty.Name,
                    System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.FlattenHierarchy | System.Reflection.BindingFlags.IgnoreCase);
            }
        }

        /// <summary>
        /// Routes node values to the conversion overload below; any other value passes through
        /// unchanged.
        /// </summary>
        protected object GetEquivalentPropertyValue(System.Reflection.PropertyInfo toProperty, object value)
        {
            if (value is IConfigurationNode)
            {
                return GetEquivalentPropertyValue(toProperty, (IConfigurationNode)value);
            }
            else
            {
                return value;
            }
        }

        /// <summary>
        /// Returns value as it is when its type derives from the target property type, or when the
        /// target type does not implement IConfigurationNode. Otherwise it looks on the target type
        /// for a public constructor taking (this node's type, value's type) and builds a new node
        /// from this pair. Failing that, it looks for a constructor taking only value's type. If
        /// neither exists, value is returned unchanged.
        /// </summary>
        protected IConfigurationNode GetEquivalentPropertyValue(System.Reflection.PropertyInfo toProperty, IConfigurationNode value)
        {
            var toType = toProperty.PropertyType;
            // IsSubclassOf is false when the two types are identical, so a value of exactly toType
            // goes on to the checks below.
            if (value.GetType().IsSubclassOf(toType))
            {
                //It's the same or derrived from the correct type, just return value
                return value;
            }

            // The interface is looked up by its simple name, ignoring case.
            if (toType.GetInterface(typeof(IConfigurationNode).Name, true) == null)
            {
                return value;
            }

            //The value of the property does not match the value being merged
            var toTypes = new List<Type>(new Type[] { GetType(), value.GetType() });
            var pairs = new List<IConfigurationNode>(new IConfigurationNode[] { this, value });

            //Get the pair constructor
            var newConstructor = toType.GetConstructor(
                System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.FlattenHierarchy,
                null,
                System.Reflection.CallingConventions.HasThis,
                toTypes.ToArray(),
                null);

            //Get reduced constructor
            if (newConstructor == null)
            {
                // Both lists drop their first entry together, so the arguments stay aligned with
                // the searched parameter types: {this, value} becomes {value}.
                toTypes.RemoveAt(0);
                pairs.RemoveAt(0);

                newConstructor = toType.GetConstructor(
                    System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.FlattenHierarchy,
                    null,
                    System.Reflection.CallingConventions.HasThis,
                    toTypes.ToArray(),
                    null);
            }


            //Examine if pair constructor exists
            if (newConstructor == null)
            {
                return value;
            }
            else
            {
                //Create new instance of Scoped Node
                return (IConfigurationNode)System.Activator.CreateInstance(toType, pairs.ToArray());
            }
        }

        /// <summary>
        /// Explicit interface entry point, forwarding to the overridable internal MergeWith.
        /// </summary>
        void INamedConfigurationNode.MergeWith(INamedConfigurationNode item)
        {
            MergeWith(item);
        }

        /// <summary>
        /// Copies every writable public property of item onto this node, skipping null, numeric
        /// zero and empty strings, so a blank value never overwrites a set one. Nested named nodes
        /// are merged in place instead of replaced. Throws ArgumentException when the two types do
        /// not implement the same interfaces in the same order; properties this node lacks are
        /// skipped.
        /// </summary>
        internal virtual void MergeWith(INamedConfigurationNode item)
        {
            // The GetInterfaces results are compared as ordered sequences, so both types must
            // report the same interfaces in the same order.
            if (!(this.GetType().GetInterfaces().SequenceEqual(item.GetType().GetInterfaces())))
            {
                throw new ArgumentException("Cannot Merge Items of different type", "item");
            }

            //Merge with item, override values in this instance with item for non-empty properties
            var itemProperties = item.GetType().GetProperties(
                System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.FlattenHierarchy);
            foreach (var itemProperty in itemProperties)
            {
                // Only settable, non-indexed properties take part; read-only properties and
                // indexers are left out.
                if (itemProperty.CanWrite && itemProperty.GetIndexParameters().Count() == 0)
                {
                    var propValue = itemProperty.GetValue(item, null);
                    if (propValue != null)
                    {
                        //if not numeric with 0 value, and not empty string, merge
                        if (!(Information.IsNumeric(propValue) && Conversions.ToDouble(propValue) == 0) 
                            && !(propValue is string && Conversions.ToString(propValue) == string.Empty))
                        {
                            var instProperty = this.GetEquivalentProperty(itemProperty, item.GetType());
                            if (instProperty == null)
                            {
                                continue;
                            }
                            var instValue = instProperty.GetValue(this, null);
                            // When both sides hold named nodes, the existing child here is merged
                            // recursively and kept, rather than replaced by item's child object.
                            if (instValue != null && instValue is INamedConfigurationNode && propValue is INamedConfigurationNode)
                            {
                                ((INamedConfigurationNode)instValue).MergeWith((INamedConfigurationNode)propValue);
                            }
                            else
                            {
                                // Converts node-valued properties to this property's type before
                                // assigning; plain values are set as they are.
                                propValue = GetEquivalentPropertyValue(instProperty, propValue);
                                instProperty.SetValue(this, propValue, null);
                            }
                        }
                    }
                }
            }

            // Runs after every copy, so any property whose value did not end up matching item's
            // value is reported as an InsightException.
            ValidateMerge(item);
        }

        /// <summary>
        /// Re-applies the merge filter. For each property with the same declared type on both
        /// nodes, this node's value must equal item's, either by Equals or, for two enumerables,
        /// element by element in order. DateLoaded is exempt, and properties whose types differ,
        /// such as converted node values, are not checked. A null here against a non-blank value on
        /// item throws.
        /// </summary>
        protected void ValidateMerge(INamedConfigurationNode item)
        {
            //Make sure that all values copied correctly.
            var itemProperties = item.GetType().GetProperties(
                System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.FlattenHierarchy);
            foreach (var itemProperty in itemProperties)
            {
                if (itemProperty.CanWrite && itemProperty.GetIndexParameters().Count() == 0 && itemProperty.Name != "DateLoaded")
                {
                    var propValue = itemProperty.GetValue(item, null);
                    if (propValue != null)
                    {
                        //if not numeric with 0 value, and not empty string, merge
                        if (!(Information.IsNumeric(propValue) && Conversions.ToDouble(propValue) == 0)
                            && !(propValue is string && Conversions.ToString(propValue) == string.Empty))
                        {
                            var instProperty = this.GetEquivalentProperty(itemProperty, item.GetType());
                            if (instProperty == null)
                            {
                                continue;
                            }
                            var instValue = instProperty.GetValue(this, null);
                            if (instProperty.PropertyType.Equals(itemProperty.PropertyType))
                            {
                                // Example: two separate lists {1, 2} and {1, 2} fail Equals, which
                                // compares references, but pass through SequenceEqual.
                                if (instValue == null || (!(instValue.Equals(propValue)) && !(instValue is System.Collections.IEnumerable && propValue is System.Collections.IEnumerable && ((System.Collections.IEnumerable)instValue).Cast<object>().SequenceEqual(((System.Collections.IEnumerable)propValue).Cast<object>()))))
                                {
                                    throw new InsightException(string.Format("Failed to merge {0} '{1}', the property {2} was not merged.", this.GetType().Name, this.Name, itemProperty.Name));
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Compares one way: every non-blank property value on this node must be found equal on
        /// compareObj, but blank values here are not checked against compareObj. Returns false at
        /// once when compareObj's type has more public properties than this type, or when this type
        /// has any indexer.
        /// </summary>
        public bool ArePropertiesEqual(NamedConfigurationNode compareObj)
        {
            var instanceProperties = this.GetType().GetProperties(
                System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.FlattenHierarchy);
            if (compareObj.GetType().GetProperties(
                System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.FlattenHierarchy)
                .Count() > instanceProperties.Count())
            {
                return false;
            }
            foreach (var instanceProperty in instanceProperties)
            {
                if (instanceProperty.GetIndexParameters().Count() > 0)
                {
                    return false;
                }
                else
                {
                    var instValue = instanceProperty.GetValue(this, null);
                    if (instValue != null)
                    {
                        //if not numeric with 0 value, and not empty string, compare
                        if (!(Information.IsNumeric(instValue) && Conversions.ToDouble(instValue) == 0)
                            && !(instValue is string && Conversions.ToString(instValue) == string.Empty))
                        {
                            // The property is looked up on compareObj's type by name, the same way
                            // as in the merge.
                            var propValue = compareObj.GetEquivalentProperty(instanceProperty, this.GetType());
                            var propProperty = propValue.GetValue(compareObj, null);
                            // Values are compared only when both properties share a declared type;
                            // otherwise the property counts as equal.
                            if (propValue.PropertyType.Equals(instanceProperty.PropertyType))
                            {
                                if (propProperty == null || (!(propProperty.Equals(instValue)) && !(propProperty is System.Collections.IEnumerable && instValue is System.Collections.IEnumerable && ((System.Collections.IEnumerable)propProperty).Cast<object>().SequenceEqual(((System.Collections.IEnumerable)instValue).Cast<object>()))))
                                {
                                    return false;
                                }
                            }
                        }
                    }
                }
            }

            return true;
        }

        public override bool Equals(object obj)
        {
            // Equal only for the same runtime type with the same Name, with null and empty names
            // counting as equal. Other properties are ignored, so two nodes named "A" with
            // different settings are equal.
            if (obj == null || this.GetType() != obj.GetType())
            {
                return false;
            }
            return (Name ?? string.Empty) == (((NamedConfigurationNode)obj).Name ?? string.Empty);
        }

        public override int GetHashCode()
        {
            // Null, empty and whitespace names share the empty-string hash, so nodes that Equals
            // treats as equal get one hash.
            if (string.IsNullOrWhiteSpace(this.Name))
            {
                return string.Empty.GetHashCode();
            }
            return this.Name.GetHashCode();
        }

        internal virtual int Order
        {
            get
            {
                return _Order;
            }
        }

        /// <summary>
        /// Overridable hook behind ICloneable.Clone; the base version returns the shallow Clone
        /// below.
        /// </summary>
        protected virtual object CloneAsObj()
        {
            return this.Clone();
        }

        object System.ICloneable.Clone()
        {
            return this.CloneAsObj();
        }

        public NamedConfigurationNode Clone()
        {
            // MemberwiseClone copies field values only, so reference-typed fields such as nested
            // nodes are shared between the copy and the original.
            return (NamedConfigurationNode)this.MemberwiseClone();
        }
    }

}
