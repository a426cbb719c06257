/*
 * Holds one message as an XML element: Name is an attribute and the element's text body is the
 * message. IMessage exposes only the text, read-only.
 */
using System.Windows.Forms;
using Fenmetia.Insight.Interfaces.Excel;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class MessageInfo : ConfigurationNode, IMessage {
        private string _Text;

        /// <summary>The message's name, by which a workbook upgrade finds it.</summary>
        [XmlAttribute]
        public string Name { get; set; }

        public MessageInfo() {
        }

        /// <summary>
        /// XmlText maps the element's inner text here, so the message is written as content, not as
        /// an attribute.
        /// </summary>
        [XmlText]
        public string Text {
            get {
                return _Text;
            }
            set {
                _Text = value;
            }
        }

        //*********************************************************
        // IMessage
        string IMessage.Text {
            get {
                return this.Text;
            }
        }

    }
}
