/*
 * Builds the runtime form of a visualisation from a VisualisationInfo. It keeps the info's control
 * definition and insert size mode, and wraps the control definition in a ControlDefinition on
 * first read. It also produces ribbon button XML stamped with the time the object was created.
 */
namespace Fenmetia.Insight.Configuration {
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Security;
    using System.Xml.Serialization;

    [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Visualisation", Justification = "Visualisation is spelt correctly with an S")]
    public class Visualisation : XDIFObjectBase, IVisualisation {

        private IControlDefinition _iControlDefinition;
        private ControlDefinition _controlDefinition;
        private VisualisationInsertSizeMode _insertSizeMode;
        private DateTime _dateLoaded;

        public Visualisation(VisualisationInfo visualisationInfo) : base(visualisationInfo) { 
            // UTC creation time. Its ticks go into the ribbon image id, so objects created at
            // different times give different image ids for the same name.
            _dateLoaded = DateTime.UtcNow;
            _iControlDefinition = visualisationInfo.ControlDefinition;
            _insertSizeMode = visualisationInfo.InsertSizeMode;
        }

        /// <summary>
        /// The wrapper is built once and cached, so a control definition taken by MergeWith after
        /// the first read is not seen here.
        /// </summary>
        public ControlDefinition ControlDefinition {
            get {
                if (_controlDefinition == null && _iControlDefinition != null) {
                    _controlDefinition = new ControlDefinition(_iControlDefinition);
                }

                return _controlDefinition;
            }
        }

        /// <summary>
        /// The control definition is replaced only by a non-null one; InsertSizeMode is always
        /// taken from item.
        /// </summary>
        public void MergeWith(IVisualisation item) {
            base.MergeWith(item);
            if (item.ControlDefinition != null) {
                _iControlDefinition = item.ControlDefinition;
            }
            _insertSizeMode = item.InsertSizeMode;
        }

        public override string RibbonButtonXML {
            get {
                String _xml = "<item id='" + SecurityElement.Escape(this.Name) + "' label='" + this[false] +
                  "' ";
                // The image id joins the escaped name, the text _asat_ and the creation ticks.
                _xml += "image='" + SecurityElement.Escape(this.Name) + "_asat_" + _dateLoaded.Ticks + "' />";
                return _xml;
            }
        }

        IControlDefinition IVisualisation.ControlDefinition {
            // NB : Implement only one of the ControlDefinition properties as the IControlDefinition interface 
            //      does not support configuration returns objects that are based on old configuration files 
            //      not the current configuration format.
            get {
                return this.ControlDefinition;
            }
        }

        public VisualisationInsertSizeMode InsertSizeMode {
            get {
                return _insertSizeMode;
            }
        }
    }
}
