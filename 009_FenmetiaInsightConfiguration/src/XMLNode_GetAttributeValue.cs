using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class XMLNode_GetAttributeValue
    {
        /// <summary>
        /// Returns the value for the specified attribute. If the specified attribute doesn't exist, this function returns null.
        /// </summary>
        public static string GetAttributeValue(this System.Xml.XmlNode target, string attributeName)
        {
            // Attributes is null for node types that cannot carry attributes, such as text nodes.
            // Those return null instead of throwing.
            var attributes = target.Attributes;
            string result = null;

            if (attributes is object)
            {
                // The name lookup is case-sensitive.
                System.Xml.XmlAttribute attr = attributes[attributeName];
                if (attr is object)
                {
                    result = attr.Value;
                }
            }

            return result;
        }
    }
}
