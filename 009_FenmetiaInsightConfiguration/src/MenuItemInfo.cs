/*
 * Describes one menu entry and, through MenuItems, its children, so nested entries form a tree
 * that XmlSerializer reads and writes recursively. Each level's children sit as MenuItem elements
 * inside that item's Menu element. The constructor's defaults apply to any attribute the XML
 * leaves out, and the IMenuItem members expose the values read-only.
 */
using System.Windows.Forms;
using Fenmetia.Insight.Interfaces.Excel;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class MenuItemInfo : NamedConfigurationNode, IMenuItem {
        private int _Before;
        private MenuItemType _ItemType;
        private string _GetVisible;
        private string _Command;
        private int _FaceId;
        private string _FeatureName;
        private MenuItemInfo[] _MenuItems;


        public MenuItemInfo() {
            // Defaults for absent attributes: Before and FaceId become -1, Command becomes
            // NotAvailable, and GetVisible and FeatureName become empty rather than null. ItemType
            // is not set here, so it keeps the enum's zero value.
            Before = -1;
            GetVisible = "";
            Command = "NotAvailable";
            FaceId = -1;
            FeatureName = "";
        }

        [XmlAttribute]
        public int Before {
            get {
                return _Before;
            }
            set {
                _Before = value;
            }
        }

        [XmlAttribute]
        public MenuItemType ItemType {
            get {
                return _ItemType;
            }
            set {
                _ItemType = value;
            }
        }

        [XmlAttribute]
        public string GetVisible {
            get {
                return _GetVisible;
            }
            set {
                _GetVisible = value;
            }
        }

        [XmlAttribute]
        public string Command {
            get {
                return _Command;
            }
            set {
                _Command = value;
            }
        }

        [XmlAttribute]
        public int FaceId {
            get {
                return _FaceId;
            }
            set {
                _FaceId = value;
            }
        }

        [XmlAttribute]
        public string FeatureName {
            get {
                return _FeatureName;
            }
            set {
                _FeatureName = value;
            }
        }

        /// <summary>
        /// An item without a Menu element keeps MenuItems null, so a leaf needs a null check before
        /// its children are walked.
        /// </summary>
        [XmlArrayItem("MenuItem")]
        [XmlArray("Menu")]
        public MenuItemInfo[] MenuItems {
            get {
                return _MenuItems;
            }
            set {
                _MenuItems = value;
            }
        }

        int IMenuItem.Before {
            get {
                return Before;
            }
        }

        string IMenuItem.Command {
            get {
                return Command;
            }
        }

        int IMenuItem.FaceId {
            get {
                return FaceId;
            }
        }

        MenuItemType IMenuItem.ItemType {
            get {
                return ItemType;
            }
        }

        /// <summary>
        /// Returns the concrete MenuItemInfo array rather than an interface view, so callers can
        /// still reach each child's setters.
        /// </summary>
        MenuItemInfo[] IMenuItem.MenuItems {
            get {
                return MenuItems;
            }
        }

        string IMenuItem.GetVisible {
            get {
                return GetVisible;
            }
        }

        string IMenuItem.FeatureName {
            get {
                return FeatureName;
            }
        }
    }
}
