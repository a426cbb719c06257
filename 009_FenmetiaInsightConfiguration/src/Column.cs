/*
 * Holds the display settings for one report column and builds them up by merging layers of column
 * descriptions. MergeWith fills each blank setting from the incoming item. An item flagged
 * Extension overrides settings with its own non-blank values. The public constructor merges the
 * given description first and then the ConfigurationManager entry registered under the same name.
 * Clone merges a column into a fresh instance through the private constructor. Getters apply
 * fallbacks: DataField falls back to Name, and HeaderText falls back to DataField. The explicit
 * IColumn members return raw or string forms, so a Column can itself be the input of a merge.
 */
using System.Windows.Forms;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// 欄位資訊
    /// </summary>
    public partial class Column : NamedConfigurationNode, IColumn
    {

        private string _cellFormatString;
        private string _dataField;
        private string _headerText;
        private HorizontalAlign _horizontalAlign;
        private VerticalAlign _verticalAlign;
        private FooterAggregate _footerAggregate;
        private Aggregate _aggregate;
        private string _formula;
        private string _footerText;
        private int _width;
        private string _url;
        private bool _applySourceFormat;

        private bool _showHeader;
        private bool _showFooter;
        /// <summary>
        /// Kept as text rather than bool: empty means unset, which lets a later merge fill it and
        /// makes Visible default to true.
        /// </summary>
        private string _visible;
        private CompareType _compareType;
        /// <summary>
        /// int.MaxValue is the "not set" marker that MergeWith checks; a column never given an
        /// order keeps the largest possible Order.
        /// </summary>
        private int _columnOrder = int.MaxValue;

        /// <summary>
        /// 建立實例
        /// </summary>
        /// <param name="columnInfo"></param>
        public Column(IColumn columnInfo)
            : base(columnInfo)
        {
            // Defaults are set before merging because MergeWith only changes these flags when the
            // item's text parses as a bool.
            _showHeader = true;
            _showFooter = true;
            MergeWith(columnInfo);
            // This second merge runs after columnInfo has filled the fields, so the registered
            // entry only fills gaps unless it is an Extension; then its non-blank values win.
            if (ConfigurationManager.Instance.ColumnInfos[columnInfo.Name] != null)
                MergeWith(ConfigurationManager.Instance.ColumnInfos[columnInfo.Name]);
        }

        private Column(Column column)
            : base(column)
        {
            _showHeader = true;
            _showFooter = true;
            // The fields start empty, so this merge copies the column's settings into the new
            // instance.
            MergeWith(column);
        }

        /// <summary>
        /// 設定運算式
        /// </summary>
        /// <param name="value"></param>
        public void SetFormula(string value)
        {
            // Assigns directly, skipping the fill-or-extend rules that MergeWith applies.
            _formula = value;
        }

        public bool Visible
        {
            get
            {
                // Null or whitespace gives true, a parsable value gives that value, and anything
                // else, such as "yes", gives false.
                bool result = true;
                if (string.IsNullOrWhiteSpace(_visible))
                    return result;

                return bool.TryParse(_visible, out result) ? result : false;
            }
        }


        internal void MergeWith(IColumn item)
        {
            if (item == null)
                return;

            // Each rule below follows one pattern: take the item's value when ours is blank, None
            // or 0, or when the item is an Extension with a non-blank value.
            if (string.IsNullOrWhiteSpace(_cellFormatString) || (item.Extension && !string.IsNullOrWhiteSpace(item.CellFormatString)))
                _cellFormatString = item.CellFormatString;

            // Grouped as (empty and different) or Extension, so an Extension item replaces the
            // data field even when its own DataField is empty. The comparison uses the DataField
            // getter, which returns Name while the field is blank.
            if (string.IsNullOrEmpty(_dataField) && (DataField ?? string.Empty) != (item.DataField ?? string.Empty) || item.Extension)
                _dataField = item.DataField;

            if (string.IsNullOrEmpty(_headerText) || (item.Extension && !string.IsNullOrEmpty(item.HeaderText)))
                _headerText = item.HeaderText;

            if (HorizontalAlign == HorizontalAlign.None || (item.Extension && item.HorizontalAlign != HorizontalAlign.None))
                _horizontalAlign = item.HorizontalAlign;

            if (VerticalAlign == VerticalAlign.None || (item.Extension && item.VerticalAlign != VerticalAlign.None))
                _verticalAlign = item.VerticalAlign;

            if (FooterAggregate == FooterAggregate.None || (item.Extension && item.FooterAggregate != FooterAggregate.None))
                _footerAggregate = item.FooterAggregate;

            if (string.IsNullOrEmpty(FooterText) || (item.Extension && !string.IsNullOrEmpty(item.FooterText)))
                _footerText = item.FooterText;

            // Width 0 counts as unset; an Extension item only overrides with a positive width.
            if (Width == 0 || (item.Extension && item.Width > 0))
                _width = item.Width;

            if (string.IsNullOrEmpty(Formula) || (item.Extension && !string.IsNullOrEmpty(item.Formula)))
                _formula = item.Formula;

            if (string.IsNullOrEmpty(Url) || (item.Extension && !string.IsNullOrEmpty(item.Url)))
                _url = item.Url;

            bool showFooter;
            // Unparsable or blank text leaves the current flag, so a layer that says nothing keeps
            // the earlier value.
            if (!string.IsNullOrWhiteSpace(item.ShowFooter) && bool.TryParse(item.ShowFooter, out showFooter))
                _showFooter = showFooter;

            bool showHeader;
            if (!string.IsNullOrWhiteSpace(item.ShowHeader) && bool.TryParse(item.ShowHeader, out showHeader))
                _showHeader = showHeader;

            // 比較方式
            if (_compareType == CompareType.None || (item.Extension && item.CompareType != CompareType.None))
                _compareType = item.CompareType;

            // 欄次
            if (item.Extension || _columnOrder == int.MaxValue)
                _columnOrder = item.ColumnOrder;


            // An Extension item replaces visibility even with an empty string, which makes Visible
            // read true again.
            if (item.Extension || string.IsNullOrEmpty(_visible))
                _visible = item.Visible;

            // Unlike the other settings, this one has no blank check, so the last merged item
            // always decides it.
            _applySourceFormat = item.ApplySourceFormat;
        }



        /// <summary>
        /// 顯示格式
        /// </summary>
        public string CellFormatString
        {
            get { return _cellFormatString; }
        }

        /// <summary>
        /// 資料欄名稱
        /// </summary>
        public string DataField
        {
            // Example: with no data field set and Name "Amount", this returns "Amount".
            get { return string.IsNullOrWhiteSpace(_dataField) ? Name : _dataField; }
        }

        /// <summary>
        /// 運算式
        /// </summary>
        public string Formula
        {
            get { return _formula; }
        }

        /// <summary>
        /// 尾欄位摘要列方式
        /// </summary>
        public FooterAggregate FooterAggregate
        {
            get { return _footerAggregate; }
        }

        /// <summary>
        /// 統計方式
        /// </summary>
        public Aggregate Aggregate
        {
            get { return _aggregate; }
        }

        /// <summary>
        /// 尾說明
        /// </summary>
        public string FooterText
        {
            get { return _footerText; }
        }

        /// <summary>
        /// 標題
        /// </summary>
        public string HeaderText
        {
            // The chain falls back to DataField and then to Name, so a bare column with Name
            // "Amount" has header "Amount".
            get { return string.IsNullOrEmpty(_headerText) ? DataField : _headerText; }
        }

        /// <summary>
        /// 文字對齊方式
        /// </summary>
        public HorizontalAlign HorizontalAlign
        {
            get { return _horizontalAlign; }
        }

        /// <summary>
        /// 垂直對齊方式
        /// </summary>
        public VerticalAlign VerticalAlign
        {
            get { return _verticalAlign; }
        }

        /// <summary>
        /// 欄寬
        /// </summary>
        public int Width
        {
            get { return _width; }
        }

        /// <summary>
        /// 超連結
        /// </summary>
        public string Url { get { return _url; } }

        /// <summary>
        /// 是否直接套用來源檔案儲存格格式
        /// </summary>
        public bool ApplySourceFormat
        {
            get { return _applySourceFormat; } 
        }

        /// <summary>
        /// 是否顯示尾
        /// </summary>
        public bool ShowFooter
        {
            get { return _showFooter; }
        }
        /// <summary>
        /// 是否顯示標題
        /// </summary>
        public bool ShowHeader
        {
            get { return _showHeader; }
        }
        string IColumn.ShowFooter
        {
            // Returns "True" or "False", which bool.TryParse accepts, so a clone merged from this
            // column keeps the flag.
            get { return _showFooter.ToString(); }
        }
        string IColumn.ShowHeader
        {
            get { return _showHeader.ToString(); }
        }
        int IColumn.ColumnOrder
        {
            get { return _columnOrder; }
        }

        /// <summary>
        /// 比較方式
        /// </summary>
        public CompareType CompareType
        {
            get { return _compareType; }
        }

        /// <summary>
        /// 欄次
        /// </summary>
        internal override int Order { get { return _columnOrder; } }

        string IColumn.Visible
        {
            get { return _visible; }
        }

        /// <summary>
        /// Serves the base class's untyped clone by returning the typed copy.
        /// </summary>
        protected override object CloneAsObj()
        {
            return Clone();
        }

        public Column Clone()
        {
            return new Column(this);
        }
    }
}
