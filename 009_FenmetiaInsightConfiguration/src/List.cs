using System;
using Fenmetia.Insight.Interfaces.Excel;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Configuration of a list and the ribbon buttons for each list layout it can be shown as.
    /// </summary>
    public partial class List : XDIFObjectBase, IList
    {
        #region private member variables

        /// <summary>
        /// Columns that will be returned only if recordset is not empty
        /// </summary>
        private ColumnInfo[] _columns;

        /// <summary>
        /// Columns that will be returned even if recordset is empty
        /// </summary>
        private ColumnInfo[] _uiColumns;

        /// <summary>
        /// All information related to this list - avoids duplication
        /// </summary>
        private ListInfo _listInfo;

        /// <summary>
        /// The number of Excel columns for at the front
        /// </summary>
        private int _width;

        /// <summary>
        /// The display order 
        /// </summary>
        private ResultOrder _resultOrder;

        /// <summary>
        /// ShowEmptyText is deprecated
        /// </summary>
        private bool _showEmptyText;

        /// <summary>
        /// Apply distinct on client side
        /// </summary>
        private bool _clientDistinct;

        /// <summary>
        /// Deprecated former names
        /// </summary>
        private NamedConfigurationNodeInfo[] _previousNames;
        
        private NamedConfigurationNodeCollection<Column> _uiColumnCollection;
        private NamedConfigurationNodeCollection<NamedConfigurationNode> _previousNameCollection;

        #endregion

        #region ctor

        /// <summary>
        /// Initializes a new instance of the <see cref="List"/> class.
        /// </summary>
        /// <param name="listinfo">The list SQL info.</param>
        public List(ListInfo listinfo)
            : base(listinfo)
        {
            _listInfo = listinfo;
            _width = listinfo.Width;
            _resultOrder = listinfo.ResultOrder;
            _showEmptyText = listinfo.ShowEmptyText;
            _columns = listinfo.Columns;
            _clientDistinct = listinfo.ClientDistinct;
            _uiColumns = listinfo.UIColumns;
            _previousNames = listinfo.PreviousNames;
        }

        #endregion

        #region public members

        /// <summary>
        /// Merges with the given list
        /// </summary>
        /// <param name="item">The item.</param>
        public void MergeWith(IList item)
        {
            base.MergeWith(item);
            // Unlike Function, a list merge overwrites the columns, UI columns, previous names and
            // ShowEmptyText even when the source values are empty. Any collection caches that were
            // already built are left unchanged.
            _showEmptyText = item.ShowEmptyText;

            _columns = item.Columns;
            _uiColumns = item.UIColumns;
            _previousNames = item.PreviousNames;
        }

        /// <summary>
        /// Flag to allow or deny editing
        /// </summary>
        public override bool IsQueryEditPossible
        {
            get
            {
                bool value;
                // An explicit "false" turns editing off. A missing or unparsable setting leaves
                // the decision to the query and the parameter checks below.
                if (bool.TryParse(AllowQueryEditing, out value) && !value)
                    return false;

                return this.Query != null &&
                       this.Query.IsQueryEditPossible &&
                       !(
                            Parameters.Any(p => p.DataType == DataType.Query)
                       );
            }
        }
        #endregion

        #region property overrides

        /// <summary>
        /// Builds the ribbon_ button XML.
        /// </summary>
        public override string RibbonButtonXML
        {
            get
            {
                // A new Guid on every read gives a unique button id each time. {0}, {1} and {2}
                // stay as format placeholders for the caller to fill.
                string test = @"<button id='Btn" + Guid.NewGuid() + "' label='{0}'" + " supertip='" + this[true] + " ' ";
                if(!string.IsNullOrEmpty(Name))test += "screentip='" + Name +" ' tag='" + Name + "' ";


                test += @"onAction='{1}' imageMso='{2}' />";
                return test;
            }
        }
        #endregion

        /// <summary>
        /// Gets the ribbon button XML.
        /// </summary>
        /// <param name="ListType">Type of the list.</param>
        /// <returns></returns>
        public string this[XDIFObjectType ListType]
        {
            get
            {
                // Each layout has its own action and image. Any other type returns null, so
                // callers need to handle a missing button.
                switch (ListType)
                {
                    case XDIFObjectType.HorizontalList:
                        return GetRibbonButtonXML(DisplayName, "HorizontalListDynamicMenuButton_Action", Name,
                                                  "RecordsMoreRecordsMenu", DisplayName, this[false]);
                    case XDIFObjectType.VerticalList:
                        return GetRibbonButtonXML(DisplayName, "VerticalListDynamicMenuButton_Action", Name,
                                                  "FieldsMenu", DisplayName, this[false]);
                    case XDIFObjectType.ValidationList:
                        return GetRibbonButtonXML(DisplayName, "ValidationListDynamicMenuButton_Action", Name,
                                                  "FieldChooser", DisplayName, this[false]);
                    case XDIFObjectType.PivotTable:
                        return GetRibbonButtonXML(DisplayName, "PivotTableDynamicMenuButton_Action", Name,
                                                  "TableSummarizeWithPivot", DisplayName, this[false]);
                    case XDIFObjectType.FlattenedPivotTable:
                        return GetRibbonButtonXML(DisplayName, "FlattenedPivotTableDynamicMenuButton_Action", Name,
                                                  "PivotSwitchRowColumn", DisplayName, this[false]);
                }
                return null;
            }
        }


        /// <summary>
        /// Gets the columns information.
        /// </summary>
        /// <value>The columns sql.</value>
        public Column[] Columns
        {
            get
            {
                // A new collection is built on every call from the info's columns and is not
                // cached.
                NamedConfigurationNodeCollection<Column> col = new NamedConfigurationNodeCollection<Column>();
                if (_listInfo.Columns != null)
                {
                    // Use list info here to get read-write access (merge)
                    foreach (ColumnInfo info in _listInfo.Columns)
                    {
                        col.Add(new Column(info), true);
                    }
                }

                return col.ToArray();
            }
        }
        public NamedConfigurationNodeCollection<Column> UIColumns
        {
            get
            {
                // Built once from the info object; changes made through a later merge do not reach
                // it.
                if (_uiColumnCollection == null)
                {
                    _uiColumnCollection = new NamedConfigurationNodeCollection<Column>();
                    if (_listInfo.UIColumns != null)
                    {

                        // Use list info here to get read-write access (merge)
                        foreach (ColumnInfo info in _listInfo.UIColumns)
                        {
                            _uiColumnCollection.Add(new Column(info), true);
                        }
                    }
                }

                return _uiColumnCollection;
            }
        }
        public NamedConfigurationNodeCollection<NamedConfigurationNode> PreviousNames
        {
            get
            {
                if (_previousNameCollection == null)
                {
                    _previousNameCollection = new NamedConfigurationNodeCollection<NamedConfigurationNode>();
                    // Cached on first access from the field; a later merge does not rebuild it.
                    _previousNameCollection.AddRange(_previousNames, true);
                }
                return _previousNameCollection;
            }
        }

        public bool ClientDistinct
        {
            get
            {
                return _clientDistinct;
            }
        }

        public bool ShowEmptyText
        {
            get { return _showEmptyText; }
        }
        #region IList members

        ColumnInfo[] IList.UIColumns
        {
            get { 
                // When no UI columns are configured, the normal columns are used instead.
                return _uiColumns ?? _columns; 
            }
        }
        NamedConfigurationNodeInfo[] IList.PreviousNames
        {
            get { return _previousNames; }
        }

        #endregion
        #region IListTableBase members

        ColumnInfo[] IListTableBase.Columns
        {
            get { return _columns; }
        }		
        #endregion

        public string AllowQueryEditing
        {
            get { return _listInfo.AllowQueryEditing; }
        }

        /// <summary>
        /// Clones this list
        /// </summary>
        /// <returns>List</returns>
        public override XDIFObjectBase Clone()
        {
            // Built from the original info object, so values that were merged into this instance
            // are not carried over.
            return new List(_listInfo);
        }

        /// <summary>
        /// Not supported for lists
        /// </summary>
        public override Query RuntimeQuery
        {
            get
            {
                // Lists have no runtime query, so both reading and setting throw.
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }
    }
}
