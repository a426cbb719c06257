using System;
using System.Diagnostics.CodeAnalysis;
using System.Xml;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class XMLNode_SetAttributeValue
    {
        /// <summary>
        /// Assigns the specified value to the specified attribute.
        /// </summary>
        /// <param name="item">The XML node on which to operate</param>
        /// <param name="attributeName">The name of the attribute to operate on</param>
        /// <param name="attributeValue">The new attribute value to assign</param>
        public static void SetAttributeValue(this System.Xml.XmlNode item, string attributeName, string attributeValue)
        {
            // By default the match is case-insensitive and a missing attribute is not created, so
            // the call does nothing when the attribute is absent.
            SetAttributeValue(item, attributeName, attributeValue, false, false);
        }

        /// <summary>
        /// Assigns the specified value to the specified attribute.
        /// </summary>
        /// <param name="item">The XML node on which to operate</param>
        /// <param name="attributeName">The name of the attribute to operate on</param>
        /// <param name="attributeValue">The new attribute value to assign</param>
        /// <param name="caseSensitive">A Boolean value indicating whether the attribute comparison is case sensitive</param>
        /// <param name="addIfNotPresent">A Boolean value indicating whether the attribute is created when it doesn't exist</param>
        public static void SetAttributeValue(this System.Xml.XmlNode item, string attributeName, string attributeValue, bool caseSensitive, bool addIfNotPresent)
        {
            XmlAttribute attribute = null;

            if (caseSensitive)
            {
                // This is an exact indexer lookup. A node without an attribute collection would
                // throw here.
                attribute = item.Attributes[attributeName];
            }
            else
            {
                // The case-insensitive match uses ordinal comparison. The first attribute that
                // matches wins if several differ only in case.
                foreach (XmlAttribute a in item.Attributes)
                {
                    if(a.Name.Equals(attributeName, StringComparison.OrdinalIgnoreCase))
                    {
                        attribute = a;
                        break;
                    }
                }
            }

            if (attribute is null && addIfNotPresent)
            {
                // The attribute is created through the owner document because XmlAttribute has no
                // public constructor. A node without an owner document, such as an XmlDocument
                // itself, would throw here.
                attribute = item.OwnerDocument.CreateAttribute(attributeName);
                item.Attributes.Append(attribute);
            }

            // When the attribute is missing and creation is off, the value is dropped without any
            // error.
            if (attribute is object)
            {
                attribute.Value = attributeValue;
            }
        }
    }
}
