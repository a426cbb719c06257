/*
 * Defines XML-serializable configuration nodes. ControlDefinitionInfo keeps a Name attribute plus
 * its inner markup verbatim as an XmlElement, reading and writing both by hand. CredentialsInfo
 * maps the user name to element text and the password to a child element.
 */
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class ControlDefinitionInfo : NamedConfigurationNode, IXmlSerializable, IControlDefinition 
    {
        private XmlElement _controlXml;

        public XmlElement ControlXml {
            get {
                return this._controlXml;
            }
        }

        public XmlSchema GetSchema() {
            return null;
        }
        public void ReadXml(XmlReader reader) {
            Name = reader["Name"];
            // For an empty element nothing is loaded, and Read moves past it; in the other branch,
            // ReadInnerXml consumes the element itself.
            if (!reader.IsEmptyElement) {
                XmlDocument doc = new XmlDocument();
                // A null resolver stops LoadXml from fetching external DTDs or entities.
                doc.XmlResolver = null;
                // The inner markup must form a single root element, otherwise LoadXml throws.
                doc.LoadXml(reader.ReadInnerXml());
                this._controlXml = doc.DocumentElement;
            } else {
                reader.Read();
            }
        }
        public void WriteXml(XmlWriter writer) {
            if (Name != null) {
                writer.WriteAttributeString("Name", Name);
            }
            if (this._controlXml != null) {
                this._controlXml.WriteTo(writer);
            }
        }
    }

    public class CredentialsInfo {
        private string _UserName;
        private PasswordInfo _Password;

        [XmlText]
        public string UserName {
            get { return this._UserName; }
            set { this._UserName = value; }
        }

        [XmlElement]
        public PasswordInfo Password {
            get { return this._Password; }
            set { this._Password = value; }
        }
    }
}
