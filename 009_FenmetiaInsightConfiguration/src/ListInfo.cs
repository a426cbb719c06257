/*
 * Describes one list as an XML-serializable configuration object: flags and sizes become
 * attributes, and the result columns, the user-interface columns and the list's former names
 * become wrapped arrays. XmlSerializer builds it through the parameterless constructor and then
 * sets only what the XML contains, so constructor defaults stand in for missing attributes. The
 * explicit IListTableBase and IList members return the same values without setters.
 */
using System.Windows.Forms;
using System.Collections.Generic;
using Fenmetia.Insight.Interfaces.Excel;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class ListInfo : XDIFObjectBaseInfo, IList {
        private bool _ClientDistinct;
        private int _Width;
        private ResultOrder _ResultOrder;
        private bool _ShowEmptyText;
        private string _AllowQueryEditing;
        private ColumnInfo[] _Columns;
        private ColumnInfo[] _UIColumns;
        private NamedConfigurationNodeInfo[] _PreviousNames;


        public ListInfo() {
            // Makes a missing ShowEmptyText attribute read as true while the other flags stay
            // false; there is no DefaultValue, so the attribute is still written out when true.
            ShowEmptyText = true;
        }

        [XmlAttribute]
        public bool ClientDistinct {
            get {
                return _ClientDistinct;
            }
            set {
                _ClientDistinct = value;
            }
        }

        [XmlAttribute]
        public int Width {
            get {
                return _Width;
            }
            set {
                _Width = value;
            }
        }

        [XmlAttribute]
        public ResultOrder ResultOrder {
            get {
                return _ResultOrder;
            }
            set {
                _ResultOrder = value;
            }
        }

        [XmlAttribute]
        public bool ShowEmptyText {
            get {
                return _ShowEmptyText;
            }
            set {
                _ShowEmptyText = value;
            }
        }

        /// <summary>
        /// Kept as a string rather than a bool and passed through unparsed.
        /// </summary>
        [XmlAttribute]
        public string AllowQueryEditing {
            get {
                return _AllowQueryEditing;
            }
            set {
                _AllowQueryEditing = value;
            }
        }

        /// <summary>
        /// Columns and UIColumns both use Column as the item element name, so only the wrapper
        /// element, Columns or UIColumns, decides which array an entry goes into; an absent wrapper
        /// leaves the array null.
        /// </summary>
        [XmlArrayItem("Column")]
        [XmlArray("Columns")]
        public ColumnInfo[] Columns {
            get {
                return _Columns;
            }
            set {
                _Columns = value;
            }
        }

        [XmlArrayItem("Column")]
        [XmlArray("UIColumns")]
        public ColumnInfo[] UIColumns {
            get {
                return _UIColumns;
            }
            set {
                _UIColumns = value;
            }
        }

        /// <summary>
        /// Each former name is a Name element under PreviousNames and is read as a
        /// NamedConfigurationNodeInfo.
        /// </summary>
        [XmlArrayItem("Name")]
        [XmlArray("PreviousNames")]
        public NamedConfigurationNodeInfo[] PreviousNames {
            get {
                return _PreviousNames;
            }
            set {
                _PreviousNames = value;
            }
        }

        bool IListTableBase.ShowEmptyText {
            get {
                return ShowEmptyText;
            }
        }

        ColumnInfo[] IListTableBase.Columns {
            get {
                return Columns;
            }
        }

        ColumnInfo[] IList.UIColumns {
            get {
                return UIColumns;
            }
        }

        string IList.AllowQueryEditing {
            get {
                return AllowQueryEditing;
            }
        }

        NamedConfigurationNodeInfo[] IList.PreviousNames {
            get {
                return PreviousNames;
            }
        }
    }
}
