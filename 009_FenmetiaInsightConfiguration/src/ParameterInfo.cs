/*
 * Describes one parameter as an XML-serializable configuration node: each setting is an attribute,
 * and the optional lookup is a nested Lookup element. XmlSerializer creates it through the
 * constructor, whose defaults stand in for attributes the XML omits, and then assigns what is
 * present. ParameterOrder is also reported through the inherited Order property, and the
 * IParameter members give read-only access to the same values.
 */
using System;
using System.Windows.Forms;
using System.Reflection;
using System.ComponentModel;
using Fenmetia.Insight.Interfaces.Excel;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class ParameterInfo : ParameterBaseInfo, IParameter {
        private ParameterType _Type;
        private string _PrefetchItem;
        private Fenmetia.Insight.Interfaces.Excel.DataType _DataType;
        private string _Description;
        private string _TableTypeName;
        private ClientAggregationAction _ClientAggregationAction;
        private int _ParameterOrder;
        private ParameterLookupInfo _lookup;
        private bool _Prefetch;
        private string _PreviewValue;
        private PrefetchMode _PrefetchMode;

        public ParameterInfo() {
            // DataType starts as Unknown and PrefetchMode as All. Type, ClientAggregationAction
            // and Prefetch keep their zero values, so Prefetch is false unless the XML says
            // otherwise.
            DataType = Fenmetia.Insight.Interfaces.Excel.DataType.Unknown;
            // With int.MaxValue, any parameter whose order is given explicitly compares lower, so
            // an ascending sort puts unordered parameters last.
            ParameterOrder = int.MaxValue;
            PrefetchMode = Configuration.PrefetchMode.All;
        }

        [XmlAttribute]
        public ParameterType Type {
            get {
                return _Type;
            }
            set {
                _Type = value;
            }
        }

        [XmlAttribute]
        public string PrefetchItem {
            get {
                return _PrefetchItem;
            }
            set {
                _PrefetchItem = value;
            }
        }

        [XmlAttribute]
        public Fenmetia.Insight.Interfaces.Excel.DataType DataType {
            get {
                return _DataType;
            }
            set {
                _DataType = value;
            }
        }

        [XmlAttribute]
        public string Description {
            get {
                return _Description;
            }
            set {
                _Description = value;
            }
        }

        [XmlAttribute]
        public string TableTypeName {
            get {
                return _TableTypeName;
            }
            set {
                _TableTypeName = value;
            }
        }

        [XmlAttribute]
        public ClientAggregationAction ClientAggregationAction {
            get {
                return _ClientAggregationAction;
            }
            set {
                _ClientAggregationAction = value;
            }
        }

        [XmlAttribute]
        public int ParameterOrder {
            get {
                return _ParameterOrder;
            }
            set {
                _ParameterOrder = value;
            }
        }

        /// <summary>
        /// Overrides the base Order, so code working on ParameterBaseInfo sees the value from the
        /// ParameterOrder attribute. It has no setter, and XmlSerializer does not write it because
        /// it is internal.
        /// </summary>
        internal override int Order {
            get {
                return ParameterOrder;
            }
        }

        [XmlElement]
        public ParameterLookupInfo Lookup {
            get {
                return _lookup;
            }
            set {
                // Links the lookup back to this parameter before storing it, as FunctionInfo does
                // for its drilldown; a null value skips the link.
                if (value != null) value.SetParent(this);
                _lookup = value;
            }
        }

        /// <summary>
        /// Prefetch is an on/off flag and PrefetchMode is a separate setting defaulting to All;
        /// nothing here ties one to the other.
        /// </summary>
        [XmlAttribute]
        public bool Prefetch {
            get {
                return _Prefetch;
            }
            set {
                _Prefetch = value;
            }
        }

        [XmlAttribute]
        public string PreviewValue {
            get {
                return _PreviewValue;
            }
            set {
                _PreviewValue = value;
            }
        }

        [XmlAttribute]
        public PrefetchMode PrefetchMode {
            get {
                return _PrefetchMode;
            }

            set {
                _PrefetchMode = value;
            }
        }

        Fenmetia.Insight.Interfaces.Excel.DataType IParameter.DataType {
            get {
                return DataType;
            }
        }

        string IParameter.Description {
            get {
                return Description;
            }
        }

        /// <summary>
        /// The lookup is handed out as the concrete ParameterLookupInfo, so interface users can
        /// still reach its setters.
        /// </summary>
        ParameterLookupInfo IParameter.Lookup {
            get {
                return Lookup;
            }
        }

        ParameterType IParameter.Type {
            get {
                return Type;
            }
        }

        string IParameter.PrefetchItem {
            get {
                return PrefetchItem;
            }
        }

        bool IParameter.Prefetch {
            get {
                return Prefetch;
            }
        }

        string IParameter.PreviewValue {
            get {
                return PreviewValue;
            }
        }

        PrefetchMode IParameter.PrefetchMode {
            get {
                return PrefetchMode;
            }
        }

        string IParameter.TableTypeName {
            get {
                return TableTypeName;
            }
        }

        ClientAggregationAction IParameter.ClientAggregationAction {
            get {
                return ClientAggregationAction;
            }
        }

        int IParameter.ParameterOrder {
            get {
                return ParameterOrder;
            }
        }
    }
}
