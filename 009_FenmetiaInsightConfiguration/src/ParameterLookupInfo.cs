/*
 * Holds the settings of a parameter's lookup: table names as strings and as a LookupTables array,
 * a result column, two column lists, a restriction flag and a query. Scalar settings are XML
 * attributes and lists are wrapped arrays. The query lives in the inherited Query property but is
 * read and written under a LookupQuery element. ParameterInfo.Lookup attaches an instance to its
 * parameter through SetParent, and the IParameterLookup members return the values read-only.
 */
using System.Windows.Forms;
using Fenmetia.Insight.Interfaces.Excel;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class ParameterLookupInfo : XDIFObjectBaseInfo, IParameterLookup {
        private bool _RestrictParameterValue;
        private string _ResultColumn;
        private string _LookupTable;
        private string _LookupRelatedTables;
        private ColumnInfo[] _Columns;
        private ColumnInfo[] _UIColumns;
        private DBTableInfo[] _LookupTables;
        private string _AllowQueryEditing;

        [XmlAttribute]
        public bool RestrictParameterValue {
            get {
                return _RestrictParameterValue;
            }
            set {
                _RestrictParameterValue = value;
            }
        }

        /// <summary>
        /// The explicit name matches the property name, so the XML name stays ResultColumn even if
        /// the property is renamed.
        /// </summary>
        [XmlAttribute("ResultColumn")]
        public string ResultColumn {
            get {
                return _ResultColumn;
            }
            set {
                _ResultColumn = value;
            }
        }

        /// <summary>
        /// This is an attribute holding a string, while LookupTable is also the item element name
        /// in LookupTables. Attributes and elements are matched separately, so the two do not
        /// collide.
        /// </summary>
        [XmlAttribute]
        public string LookupTable {
            get {
                return _LookupTable;
            }
            set {
                _LookupTable = value;
            }
        }

        [XmlAttribute]
        public string LookupRelatedTables {
            get {
                return _LookupRelatedTables;
            }
            set {
                _LookupRelatedTables = value;
            }
        }

        /// <summary>
        /// As in ListInfo, Columns and UIColumns share the Column item name and differ only by
        /// wrapper element; an absent wrapper leaves the array null.
        /// </summary>
        [XmlArray("Columns")]
        [XmlArrayItem("Column")]
        public ColumnInfo[] Columns {
            get {
                return _Columns;
            }
            set {
                _Columns = value;
            }
        }

        [XmlArray("UIColumns")]
        [XmlArrayItem("Column")]
        public ColumnInfo[] UIColumns {
            get {
                return _UIColumns;
            }
            set {
                _UIColumns = value;
            }
        }

        [XmlArray("LookupTables")]
        [XmlArrayItem("LookupTable")]
        public DBTableInfo[] LookupTables {
            get {
                return _LookupTables;
            }
            set {
                _LookupTables = value;
            }
        }

        [XmlAttribute]
        public string AllowQueryEditing {
            get {
                return _AllowQueryEditing;
            }
            set {
                _AllowQueryEditing = value;
            }
        }

        public ParameterLookupInfo() {
        }

        #region IParameterLookup Members

        /// <summary>
        /// Has no field of its own and reads and writes the inherited Query. Setting LookupQuery
        /// therefore replaces Query and the reverse, and both names refer to the same object.
        /// </summary>
        [XmlElement]
        public QueryInfo LookupQuery {
            get {
                return Query;
            }
            set {
                Query = value;
            }
        }

        bool IParameterLookup.RestrictParameterValue {
            get {
                return RestrictParameterValue;
            }
        }

        ColumnInfo[] IParameterLookup.Columns {
            get {
                return Columns;
            }
        }

        ColumnInfo[] IParameterLookup.UIColumns {
            get {
                return UIColumns;
            }
        }

        string IParameterLookup.AllowQueryEditing {
            get {
                return AllowQueryEditing;
            }
        }

        string IParameterLookup.LookupTable {
            get {
                return LookupTable;
            }
        }

        string IParameterLookup.LookupRelatedTables {
            get {
                return LookupRelatedTables;
            }
        }

        DBTableInfo[] IParameterLookup.LookupTables {
            get {
                return LookupTables;
            }
        }

        #endregion IParameterLookup Members
    }
}
