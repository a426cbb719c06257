/*
 * Describes a visualisation as stored in configuration XML, with each property mapped to an
 * element or attribute by its XmlSerializer attribute. Members marked StudioIgnore carry that
 * attribute for the code that reads it. Visualisation reads ControlDefinition and InsertSizeMode
 * from this class in its constructor. The explicit IVisualisation members return the same values
 * through the interface types.
 */
namespace Fenmetia.Insight.Configuration {
    using System.Diagnostics.CodeAnalysis;
    using System.Xml.Serialization;

    [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Visualisation", Justification = "Visualisation is spelt correctly with an S")]
    public class VisualisationInfo : XDIFObjectBaseInfo, IVisualisation {
        private ControlDefinitionInfo _ControlDefinition;
        private VisualisationInsertSizeMode _InsertSizeMode;
        private string _ConnectionNo;
        private QueryInfo _PrefetchQuery;
        private DrilldownInfo _DrillDown;


        /// <summary>
        /// XmlSerializer needs a public parameterless constructor; every field starts null or at
        /// its default.
        /// </summary>
        public VisualisationInfo() {
        }

        [XmlElement()]
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Visualisation", Justification = "Visualisation is spelt correctly with an S")]
        public ControlDefinitionInfo ControlDefinition {
            get {
                return _ControlDefinition;
            }
            set {
                _ControlDefinition = value;
            }
        }

        [XmlAttribute]
        public VisualisationInsertSizeMode InsertSizeMode {
            get {
                return _InsertSizeMode;
            }
            set {
                _InsertSizeMode = value;
            }
        }

        /// <summary>
        /// Reads and writes the base value unchanged; the only difference from the base member is
        /// the StudioIgnore attribute.
        /// </summary>
        [StudioIgnore()]
        public override QueryInfo ResultQuery {
            get {
                return base.ResultQuery;
            }
            set {
                base.ResultQuery = value;
            }
        }

        [XmlAttribute()]
        [StudioIgnore()]
        public string ConnectionNo {
            get {
                return _ConnectionNo;
            }
            set {
                _ConnectionNo = value;
            }
        }

        [XmlElement()]
        [StudioIgnore()]
        public QueryInfo PrefetchQuery {
            get {
                return _PrefetchQuery;
            }
            set {
                _PrefetchQuery = value;
            }
        }

        /// <summary>
        /// Serialised under the element name DrillDown.
        /// </summary>
        [XmlElement("DrillDown")]
        [StudioIgnore()]
        public DrilldownInfo DrillDown {
            get {
                return this._DrillDown;
            }
            set {
                this._DrillDown = value;
            }
        }

        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Visualisation", Justification = "Visualisation is spelt correctly with an S")]
        IControlDefinition IVisualisation.ControlDefinition {
            // NB : Implement only one of the ControlDefinition properties as the IControlDefinition interface 
            //      does not support configuration returns objects that are based on old configuration files 
            //      not the current configuration format.
            get {
                return this.ControlDefinition;
            }
        }

        /// <summary>
        /// Returns the value of the public InsertSizeMode property.
        /// </summary>
        VisualisationInsertSizeMode IVisualisation.InsertSizeMode {
            get {
                return this.InsertSizeMode;
            }
        }
    }
}
