using System.Xml.Serialization;
using System.Diagnostics.CodeAnalysis;
using XDIF.Configuration;
using XDIF.Modules.Query.Config;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Contains configuration Information for a configured Visualisation
    /// </summary>
    [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Visualisation", Justification = "Visualisation is spelt correctly with an S")]
    public partial class VisualisationInfo : XDIFObjectBaseInfo, IVisualisation
    {
        #region Constructors

        /// <summary>
        /// Default Constructor
        /// </summary>
        public VisualisationInfo()
            : base()
        {
        }

        #endregion

        #region Definitions

        /// <summary>
        /// Gets or sets the control definition
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Visualisation", Justification = "Visualisation is spelt correctly with an S")]
        [XmlElement]
        public ControlDefinitionInfo ControlDefinition
        {
            get { return _ControlDefinition; }
            set { _ControlDefinition = value; }
        }

        /// <summary>
        /// Explicit implementation because the interface member is typed IControlDefinition; it
        /// hands back the same object as ControlDefinition, read-only, so interface callers cannot
        /// replace it.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Visualisation", Justification = "Visualisation is spelt correctly with an S")]
        IControlDefinition IVisualisation.ControlDefinition
        {
            get
            {
                return this.ControlDefinition;
            }
        }

        /// <summary>
        /// Gets or Sets the mode to use when sizing graphics inserted in this visualisation
        /// </summary>
        [XmlAttribute]
        public VisualisationInsertSizeMode InsertSizeMode
        {
            // Saved as the enum member name in an XML attribute; a name that is not a member fails
            // deserialization.
            get { return _InsertSizeMode; }
            set { _InsertSizeMode = value; }
        }
        /// <summary>
        /// Read-only view of InsertSizeMode for IVisualisation callers.
        /// </summary>
        VisualisationInsertSizeMode IVisualisation.InsertSizeMode
        {
            get
            {
                return InsertSizeMode;
            }
        }

        #endregion

        #region Queries

        /// <summary>
        /// Gets or sets the result query
        /// </summary>
        [StudioIgnore]
        public override QueryInfo ResultQuery
        {
            // Only forwards to the base property; the override exists so the StudioIgnore
            // attribute can be placed on it.
            get { return base.ResultQuery; }
            set { base.ResultQuery = value; }
        }

        /// <summary>
        /// Connection that should be used when running this query
        /// </summary>
        [StudioIgnore]
        [XmlAttribute]
        public string ConnectionNo
        {
            // A null value is left out of the XML rather than written as an empty attribute.
            get { return _ConnectionNo; }
            set { _ConnectionNo = value; }
        }

        /// <summary>
        /// Gets or sets an optionally configured query that will be run before rendering
        /// </summary>
        [StudioIgnore]
        [XmlElement]
        public QueryInfo PrefetchQuery
        {
            // Left out of the XML when null, since the query is optional.
            get { return _PrefetchQuery; }
            set { _PrefetchQuery = value; }
        }

        #endregion

        #region Drilldown

        /// <summary>
        /// Gets or set drilldowns for this visualisation
        /// </summary>
        [StudioIgnore]
        [XmlElement("DrillDown")]
        public DrilldownInfo DrillDown
        {
            get { return _DrillDown; }
            set { _DrillDown = value; }
        }

        #endregion
    }

}
