/*
 * Models one category in a configuration tree. It owns collections of tables, lists, functions and
 * visualisations, builds its settings from one or more category sources, and renders its visible
 * items as ribbon XML. The constructor creates the empty child collections with this node as their
 * owner, marks the order as unset and merges the first source. Further MergeWith calls only fill
 * unset values, unless the source is an extension, which may override values or add to them. The
 * Get methods filter items by their Visible text and sort them, and the To...RibbonMenuXMLString
 * methods join the resulting items' XML, optionally wrapped in a menu or gallery element.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Fenmetia.Insight.Interfaces.Excel;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public partial class Category : NamedConfigurationNode, ICategory
    {
        #region "Private Member Variables"

        /// <summary>
        /// Each collection is created with this category as its owner in the constructor and is
        /// never replaced.
        /// </summary>
        private NamedConfigurationNodeCollection<Table> _tables;
        private NamedConfigurationNodeCollection<List> _lists;
        private NamedConfigurationNodeCollection<Function> _functions;
        private NamedConfigurationNodeCollection<Visualisation> _visualisations;

        private string _description;
        private string[] _supportedDataProviders;
        /// <summary>
        /// int.MaxValue marks the order as unset, so the first source that gives a lower value can
        /// claim it.
        /// </summary>
        private int _categoryOrder;
        /// <summary>
        /// Zero means unset for the gallery rows and columns, and the XML builder leaves out the
        /// matching attribute.
        /// </summary>
        private int _galleryRows;
        private int _galleryColumns;
        private ListMenuType _visibleListMenus;
        /// <summary>
        /// Kept as raw text. MergeWith stores only values that bool.TryParse accepts, so this is
        /// null or a parseable "true"/"false".
        /// </summary>
        private string _visible;

        /// <summary>
        /// Galleries for categories with one of these exact names get an image attribute equal to
        /// the category name.
        /// </summary>
        private static readonly string[] _defaultGaugeCategoryNames = { "CircularGauges", "LinearGauges", "NumericGauges" };

        #endregion

        #region "Constructors"

        public Category(CategoryInfo categoryInfo) : base(categoryInfo)
        {
            _tables = new NamedConfigurationNodeCollection<Table>(this);
            _lists = new NamedConfigurationNodeCollection<List>(this);
            _functions = new NamedConfigurationNodeCollection<Function>(this);
            _visualisations = new NamedConfigurationNodeCollection<Visualisation>(this);
            // Must be set before MergeWith, because the merge takes the source's order only when
            // the current order is still int.MaxValue.
            _categoryOrder = int.MaxValue;
            MergeWith(categoryInfo);
        }

        #endregion

        #region "Internal methods"
        /// <summary>
        /// A non-extension source only fills values that are still unset. An extension source also
        /// overrides them with its own non-empty values, or unions them into the current values.
        /// </summary>
        internal void MergeWith(ICategory ICategory)
        {
            // Once any source sets BeginGroup it stays true, because later false values cannot
            // clear it.
            _beginGroup |= ICategory.BeginGroup;
            // If the current description is "Sales", a plain source with "Revenue" leaves it as
            // "Sales", while an extension with "Revenue" replaces it.
            if (string.IsNullOrWhiteSpace(_description) || (ICategory.Extension && !string.IsNullOrWhiteSpace(ICategory.Description)))
            {
                _description = ICategory.Description;
            }
            if (_supportedDataProviders == null)
            {
                _supportedDataProviders = ICategory.SupportedDataProviders;
            }
            else if (ICategory.Extension && (ICategory.SupportedDataProviders != null))
            {
                // Union drops duplicates, so {"A","B"} merged with {"B","C"} gives {"A","B","C"}.
                _supportedDataProviders = _supportedDataProviders.Union(ICategory.SupportedDataProviders).ToArray();
            }
            // An extension replaces an order of 5 with 3, but an extension that leaves its order
            // at int.MaxValue keeps 5.
            if (_categoryOrder == int.MaxValue || (ICategory.Extension && ICategory.CategoryOrder < int.MaxValue))
            {
                _categoryOrder = ICategory.CategoryOrder;
            }
            if (_galleryColumns == 0 || (ICategory.Extension && ICategory.GalleryColumns > 0))
            {
                _galleryColumns = ICategory.GalleryColumns;
            }
            if (_galleryRows == 0 || (ICategory.Extension && ICategory.GalleryRows > 0))
            {
                _galleryRows = ICategory.GalleryRows;
            }
            // Flags are OR'd in, so menus can be added but never removed. A plain source
            // contributes only while no menus are set yet.
            if (_visibleListMenus == ListMenuType.None || ICategory.Extension)
            {
                _visibleListMenus = _visibleListMenus | ICategory.VisibleListMenus;
            }
            bool b;
            // Any source, extension or not, whose Visible text parses as a bool overwrites the
            // stored value. Text that does not parse is ignored.
            if (bool.TryParse(ICategory.Visible, out b)) 
            {
                _visible = ICategory.Visible;
            }
        }
        #endregion

        #region "Public properties"

        public NamedConfigurationNodeCollection<List> Lists
        {
            get { return _lists; }
        }

        public NamedConfigurationNodeCollection<Table> Tables
        {
            get { return _tables; }
        }

        public NamedConfigurationNodeCollection<Function> Functions
        {
            get { return _functions; }
        }

        public NamedConfigurationNodeCollection<Visualisation> Visualisations
        {
            get { return _visualisations; }
        }

        #endregion

        #region "Public methods"
        /// <summary>
        /// Returns the names of all functions, hidden ones included, in collection order.
        /// </summary>
        public string[] FunctionNames()
        {
            List<string> Names = new List<string>();

            foreach (Function fun in Functions)
            {
                Names.Add(fun.Name);
            }
            return Names.ToArray();
        }

        /// <summary>
        /// Keeps functions whose Visible text String_IsTrue.IsTrue accepts, then sorts them by
        /// ItemOrder with Name breaking ties. The middle query passes items through unchanged.
        /// </summary>
        public IList<Function> GetFunctions()
        {
            var v1 = from fun in this.Functions where String_IsTrue.IsTrue(fun.Visible) select fun;
            var v2 = from fun in v1 select fun;
            var v3 = from fun in v2 orderby fun.ItemOrder select fun;
            var v4 = v3.ThenBy(fun => fun.Name);
            return v4.ToList();
        }

        /// <summary>
        /// Uses the same filter and order as GetFunctions, but also requires the return data type
        /// to match. The non-short-circuit &amp; evaluates both tests for each function.
        /// </summary>
        public IList<Function> GetFunctions(DataType functionReturnDataType)
        {
            var v1 = from fun in this.Functions where (fun.ReturnDataType == functionReturnDataType) & String_IsTrue.IsTrue(fun.Visible) select fun;
            var v2 = from fun in v1 select fun;
            var v3 = from fun in v2 orderby fun.ItemOrder select fun;
            var v4 = v3.ThenBy(fun => fun.Name);
            return v4.ToList();
        }

        /// <summary>
        /// Ties on ItemOrder are broken by DisplayName.
        /// </summary>
        public IList<List> GetLists()
        {
            var v1 = from list in this.Lists where String_IsTrue.IsTrue(list.Visible) select list;
            var v2 = from list in v1 select list;
            var v3 = from list in v2 orderby list.ItemOrder select list;
            var v4 = v3.ThenBy(list => list.DisplayName);
            return v4.ToList();
        }

        /// <summary>
        /// Ties on ItemOrder are broken by Description.
        /// </summary>
        public IList<Table> GetTables()
        {
            var v1 = from Table in this.Tables where String_IsTrue.IsTrue(Table.Visible) select Table;
            var v2 = from Table in v1 select Table;
            var v3 = from Table in v2 orderby Table.ItemOrder select Table;
            var v4 = v3.ThenBy(Table => Table.Description);
            return v4.ToList();
        }
        /// <summary>
        /// Ties on ItemOrder are broken by Description.
        /// </summary>
        public IList<Visualisation> GetVisualisations()
        {
            var v1 = from Visualisation in this.Visualisations where String_IsTrue.IsTrue(Visualisation.Visible) select Visualisation;
            var v2 = from Visualisation in v1 select Visualisation;
            var v3 = from Visualisation in v2 orderby Visualisation.ItemOrder select Visualisation;
            var v4 = v3.ThenBy(Visualisation => Visualisation.Description);
            return v4.ToList();
        }
        /// <summary>
        /// With asSubMenu false, returns only the concatenated button XML, which is an empty string
        /// when no function is visible. A new Guid gives the wrapping menu a different id on each
        /// call.
        /// </summary>
        public string ToFunctionRibbonMenuXMLString(bool asSubMenu)
        {
            string s = string.Empty;
            if (asSubMenu)
            {
                s = "<menu id='Category" + Guid.NewGuid().ToString()  + "' ";
                s = s + "label='" + Description + "'> ";
            }
            foreach (Function fun in this.GetFunctions())
            {
                s = s + fun.RibbonButtonXML;
            }
            if (asSubMenu)
            {
                s = s + "</menu>";
            }
            return s;
        }
        public string ToListRibbonMenuXMLString(XDIFObjectType listType, bool asSubMenu)
        {
            string s = string.Empty;
            if (asSubMenu)
            {
                s = "<menu id='Category" + Guid.NewGuid().ToString() + "' ";
                s = s + "label='" + Description + "'> ";
            }
            foreach (List fun in this.GetLists())
            {
                // Appends whatever the list's indexer returns for the requested list type.
                s = s + fun[listType];
            }
            if (asSubMenu)
            {
                s = s + "</menu>";
            }
            return s;
        }
        public string ToTableRibbonMenuXMLString(bool asSubMenu)
        {
            string s = string.Empty;
            if (asSubMenu)
            {
                s = "<menu id='Category" + Guid.NewGuid().ToString() + "' ";
                s = s + "label='" + Description + "'> ";
            }
            foreach (Table Table in this.GetTables())
            {
                s = s + Table.RibbonButtonXML;
            }
            if (asSubMenu)
            {
                s = s + "</menu>";
            }
            return s;
        }

        public string ToVisualisationRibbonMenuXMLString(bool asSubmenu)
        {
            string s = string.Empty;

            if (asSubmenu)
            {
                // Wraps the items in a gallery rather than a menu. All buttons share the named
                // onAction handler, and the columns and rows attributes appear only when the value
                // is above zero.
                s = "<gallery id='Category" + Guid.NewGuid().ToString() + "' ";
                s += "onAction='VisualisationDynamicGalleryButton_Action' ";
                s += "showItemLabel='false' ";
                if (this.GalleryColumns > 0)
                {
                    s += string.Format("columns='{0}' ", this.GalleryColumns);
                }
                if (this.GalleryRows > 0)
                {
                    s = s + string.Format("rows ='{0}' ", this.GalleryRows);
                }
                // LINQ Contains uses the default string comparer, so the name must match exactly,
                // including case.
                if (_defaultGaugeCategoryNames.Contains(Name))
                {
                    s = s + "image='" + Name + "' ";
                }
                s = s + "label='" + Description + "'> ";
            }
            foreach (Visualisation Visualisation in GetVisualisations())
            {
                s = s + Visualisation.RibbonButtonXML;
            }
            if (asSubmenu)
            {
                s = s + "</gallery>";
            }
            return s;
        }

        #endregion

        #region "Public properties"
        /// <summary>
        /// Returns true unless a merged source supplied text that parses as false. A null value
        /// counts as visible.
        /// </summary>
        public bool IsVisible
        {
            get
            {
                bool b;
                if (bool.TryParse(_visible, out b))
                {
                    return b;
                }
                return true;
            }
        }

        /// <summary>
        /// Falls back to Name when the description is null or empty. A description made only of
        /// whitespace is returned as it is.
        /// </summary>
        public string Description
        {
            get
            {
                if (string.IsNullOrEmpty(_description))
                {
                    return Name;
                }
                else
                {
                    return _description;
                }

            }
        }

        /// <summary>
        /// Null when no merged source supplied any providers.
        /// </summary>
        public string[] SupportedDataProviders
        {
            get { return _supportedDataProviders; }
        }

        public int CategoryOrder
        {
            get { return _categoryOrder; }
        }

        public int GalleryColumns
        {
            get { return _galleryColumns; }
        }

        public int GalleryRows
        {
            get { return _galleryRows; }
        }

        public ListMenuType VisibleListMenus
        {
            get { return _visibleListMenus; }
        }

        public string Visible 
        {
            get { return _visible; }
        }
        #endregion

    }
}
