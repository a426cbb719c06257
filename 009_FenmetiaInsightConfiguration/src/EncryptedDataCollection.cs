/*
 * Keeps a collection of configuration nodes as a single encrypted string. SetData serializes the
 * collection to XML and encrypts it with a password, and GetData decrypts and deserializes it. The
 * IXmlSerializable members write and read only that string as the element's content.
 */
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Xml.Schema;

namespace Fenmetia.Insight.Configuration {
    public class EncryptedDataCollection<T> : IXmlSerializable where T : ConfigurationNode {
        private string _data;

		public void SetData(ConfigurationNodeCollection<T> items, string password) {
			XmlSerializer serializer = new XmlSerializer(typeof(ConfigurationNodeCollection<T>));
			using (StringWriter writer = new StringWriter()) {
				serializer.Serialize(writer, items);
				this._data = Encryption.EncryptString(writer.ToString(), password);
			}
        }
		
		public ConfigurationNodeCollection<T> GetData(string password) {
			// Expects the same password that was given to SetData.
			using (StringReader reader = new StringReader(Encryption.DecryptString(_data, password))) {
				return (ConfigurationNodeCollection<T>)new XmlSerializer(typeof(ConfigurationNodeCollection<T>)).Deserialize(reader);
			}
        }

        public XmlSchema GetSchema() {
            return null;
        }

        public void ReadXml(XmlReader reader) {
            _data = reader.ReadInnerXml();
        }

        public void WriteXml(XmlWriter writer) {
            writer.WriteString(_data);
        }
    }
}
