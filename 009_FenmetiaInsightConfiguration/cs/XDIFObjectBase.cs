// The base of Insight's runtime objects (functions, lists, tables, drilldowns, visualisations,
// parameter lookups) and of their serialised forms. Missing in the first commit; written from the
// members the derived classes and their callers use.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.ComponentModel;
    using System.Linq;
    using System.Security;
    using System.Xml.Serialization;

    /// <summary>
    /// Serialised (configuration file) form of an Insight object.
    /// </summary>
    public class XDIFObjectBaseInfo : NamedConfigurationNode, IXDIFObjectBase
    {
        public XDIFObjectBaseInfo()
        {
            ItemOrder = int.MaxValue;
        }

        [XmlAttribute]
        public string Inherits { get; set; }

        [XmlAttribute]
        public string CategoryName { get; set; }

        [XmlAttribute]
        public string ConnectionNo { get; set; }

        [XmlAttribute]
        public string Description { get; set; }

        [XmlAttribute]
        public string DisplayName { get; set; }

        [XmlAttribute]
        public string ShortDescription { get; set; }

        [XmlAttribute]
        [DefaultValue(int.MaxValue)]
        public int ItemOrder { get; set; }

        [XmlAttribute]
        public string Visible { get; set; }

        [XmlArray("Options")]
        [XmlArrayItem("Option")]
        public NamedConfigurationNodeCollection<NameValueConfigurationNode> Options { get; set; }

        [XmlArray("Parameters"), XmlArrayItem("Parameter")]
        public ParameterInfo[] Parameters { get; set; }

        [XmlElement("Query")]
        public QueryInfo Query { get; set; }

        [XmlElement("ResultQuery")]
        public virtual QueryInfo ResultQuery { get; set; }

        [XmlElement("PrefetchQuery")]
        public QueryInfo PrefetchQuery { get; set; }

        [XmlIgnore]
        public bool IsQueryEditPossible
        {
            get { return Query != null && Query.IsQueryEditPossible; }
        }

        /// <summary>True when this object only extends one of the same name.</summary>
        [XmlIgnore]
        public bool IsExtension
        {
            get { return Extension; }
        }
    }

    /// <summary>
    /// Runtime form of an Insight object: built from its configuration (IXDIFObjectBase) and merged
    /// with extensions of the same name.
    /// </summary>
    public abstract partial class XDIFObjectBase : NamedConfigurationNode, IXDIFObjectBase
    {
        private string _description;
        private ParameterCollection _parameters;
        private Query _query;
        private Query _resultQuery;
        private Query _prefetchQuery;

        protected XDIFObjectBase()
        {
            ItemOrder = int.MaxValue;
        }

        protected XDIFObjectBase(IXDIFObjectBase info)
            : base(info)
        {
            ItemOrder = int.MaxValue;
            CopyFrom(info, true);
        }

        protected XDIFObjectBase(Query query)
        {
            ItemOrder = int.MaxValue;
            _query = query;
        }

        private void CopyFrom(IXDIFObjectBase info, bool all)
        {
            if (all || !string.IsNullOrEmpty(info.Name)) Name = info.Name;
            if (all || !string.IsNullOrEmpty(info.CategoryName)) CategoryName = info.CategoryName;
            if (all || !string.IsNullOrEmpty(info.ConnectionNo)) ConnectionNo = info.ConnectionNo;
            if (all || !string.IsNullOrEmpty(info.Description)) _description = info.Description;
            if (all || !string.IsNullOrEmpty(info.DisplayName)) DisplayName = info.DisplayName;
            if (all || !string.IsNullOrEmpty(info.ShortDescription)) ShortDescription = info.ShortDescription;
            if (all || info.ItemOrder < int.MaxValue) ItemOrder = info.ItemOrder;
            if (all || info.Visible != null) Visible = info.Visible;
            if (info.Options != null) Options = info.Options;
            if (info.Examples != null) Examples = info.Examples;
            if (info.Remarks != null) Remarks = info.Remarks;
            if (info.Parameters != null)
            {
                if (_parameters == null || all)
                    _parameters = new ParameterCollection(this, info.Parameters.Cast<IParameter>());
                else
                    _parameters.MergeWith(new ParameterCollection(this, info.Parameters.Cast<IParameter>()));
            }
            else if (all)
            {
                // A runtime object copied (a clone) has no parameter infos: its parameters are
                // copied instead.
                var source = info as XDIFObjectBase;
                _parameters = source != null && source._parameters != null
                    ? new ParameterCollection(this, source._parameters.Cast<IParameter>())
                    : new ParameterCollection(this);
            }
            if (info.Query != null) QueryInfo = info.Query;
            if (info.ResultQuery != null) ResultQueryInfo = info.ResultQuery;
            if (info.PrefetchQuery != null) PrefetchQueryInfo = info.PrefetchQuery;
        }

        /// <summary>Takes over the non-empty settings of item.</summary>
        public void MergeWith(IXDIFObjectBase item)
        {
            CopyFrom(item, false);
        }

        internal override void MergeWith(INamedConfigurationNode item)
        {
            if (item is IXDIFObjectBase)
                MergeWith((IXDIFObjectBase)item);
            else
                base.MergeWith(item);
        }

        public string CategoryName { get; set; }

        public string ConnectionNo { get; set; }

        public virtual string Description
        {
            get { return string.IsNullOrEmpty(_description) ? DefaultDescription : _description; }
            protected set { _description = value; }
        }

        private string _displayName;

        public string DisplayName
        {
            get { return string.IsNullOrEmpty(_displayName) ? Name : _displayName; }
            set { _displayName = value; }
        }

        public string ShortDescription { get; set; }

        public int ItemOrder { get; set; }

        internal override int Order
        {
            get { return ItemOrder; }
        }

        public string Visible { get; set; }

        public NamedConfigurationNodeCollection<NameValueConfigurationNode> Options { get; set; }

        /// <summary>The object's parameters (a runtime copy of the configured ones).</summary>
        public ParameterCollection Parameters
        {
            get { return _parameters ?? (_parameters = new ParameterCollection(this)); }
            protected set { _parameters = value; }
        }

        public QueryInfo QueryInfo { get; set; }

        public QueryInfo ResultQueryInfo { get; set; }

        public QueryInfo PrefetchQueryInfo { get; set; }

        /// <summary>True once the runtime query has been built from its configuration.</summary>
        public bool IsQueryCreated
        {
            get { return _query != null; }
        }

        public Query Query
        {
            get
            {
                if (_query == null && QueryInfo != null)
                {
                    _query = new Query(QueryInfo);
                    _query.SetParent(this);
                }
                return _query;
            }
            set { _query = value; }
        }

        /// <summary>The query the object's results come from: its result query where one is
        /// configured, else its query.</summary>
        public Query ResultQuery
        {
            get
            {
                if (_resultQuery == null && ResultQueryInfo != null)
                {
                    _resultQuery = new Query(ResultQueryInfo);
                    _resultQuery.SetParent(this);
                }
                return _resultQuery ?? Query;
            }
            set { _resultQuery = value; }
        }

        public Query PrefetchQuery
        {
            get
            {
                if (_prefetchQuery == null && PrefetchQueryInfo != null)
                {
                    _prefetchQuery = new Query(PrefetchQueryInfo);
                    _prefetchQuery.SetParent(this);
                }
                return _prefetchQuery;
            }
            set { _prefetchQuery = value; }
        }

        /// <summary>The query that runs: the result query where one is configured, else the query.</summary>
        private Query _runtimeQuery;

        public virtual Query RuntimeQuery
        {
            get { return _runtimeQuery ?? ResultQuery ?? Query; }
            set { _runtimeQuery = value; }
        }

        public virtual bool IsQueryEditPossible
        {
            get { return Query != null && Query.IsQueryEditPossible; }
        }

        /// <summary>
        /// Whether the object can run on the connection: an object bound to a connection number
        /// runs only on that connection.
        /// </summary>
        public virtual bool SupportsConnection(Connection connection)
        {
            if (connection == null) return false;
            int connectionNo;
            if (string.IsNullOrWhiteSpace(ConnectionNo) || !int.TryParse(ConnectionNo, out connectionNo)) return true;
            return connectionNo == connection.ConnectionNo;
        }

        /// <summary>Visible resolved to a boolean (blank is visible).</summary>
        public bool ResolveVisibility()
        {
            return XDIFObjectBase_IsVisible.IsVisible(this);
        }

        /// <summary>
        /// Resolves a Visible that is an expression of parameters ("@Period = 'YTD'") with the
        /// parameters' values; Visible then holds the result ("True" or "False").
        /// </summary>
        public void ResolveVisibility(ParameterCollection parameters, Connection connection)
        {
            bool visible;
            if (string.IsNullOrWhiteSpace(Visible) || bool.TryParse(Visible, out visible)) return;
            var provider = connection == null ? null : connection.DataProvider;
            var expression = QueryExecuter.ResolveQueryText(provider, Visible, parameters);
            try
            {
                Visible = Convert.ToBoolean(Evaluator.EvalToObject(expression.Replace("<>", "!=").Replace("=", "==").Replace("!==", "!=").Replace("<==", "<=").Replace(">==", ">=")
                    .Replace(" AND ", " && ").Replace(" OR ", " || ").Replace(" and ", " && ").Replace(" or ", " || "))).ToString();
            }
            catch (Exception)
            {
                Visible = bool.FalseString;
            }
        }

        /// <summary>The XML-escaped description (true) or display name (false), for ribbon XML.</summary>
        public string this[bool description]
        {
            get { return SecurityElement.Escape((description ? Description : DisplayName) ?? string.Empty); }
        }

        /// <summary>
        /// A ribbon button; {0} takes the name, {1} the action and {2} the image.
        /// </summary>
        public virtual string RibbonButtonXML
        {
            get
            {
                return "<button id='{0}' label='" + this[false].Replace("{", "{{").Replace("}", "}}") +
                       "' supertip='" + this[true].Replace("{", "{{").Replace("}", "}}") +
                       "' tag='{0}' onAction='{1}' imageMso='{2}' />";
            }
        }

        protected static string GetRibbonButtonXML(string label, string action, string tag, string image, string screentip, string supertip)
        {
            return string.Format("<button id='Btn{0}' label='{1}' tag='{2}' onAction='{3}' imageMso='{4}' screentip='{5}' supertip='{6}' />",
                Guid.NewGuid(), SecurityElement.Escape(label ?? string.Empty), SecurityElement.Escape(tag ?? string.Empty), action, image,
                SecurityElement.Escape(screentip ?? string.Empty), SecurityElement.Escape(supertip ?? string.Empty));
        }

        /// <summary>The name an object (a drilldown's sheet) gets when none is set.</summary>
        public static string DefaultName
        {
            get { return ResourceHelper.GetString("InsightStrings", "DrillDown"); }
        }

        /// <summary>The description an object has when none is set.</summary>
        public static string DefaultDescription
        {
            get { return string.Empty; }
        }

        /// <summary>False once the object failed, until its manager clears the error flags.</summary>
        public bool IsValid { get; set; } = true;

        /// <summary>
        /// The parameter that gives the connection number when ConnectionNo names a parameter
        /// rather than a connection ("{Connection}", "@Connection" or "Connection").
        /// </summary>
        public Parameter GetConnectionParameter()
        {
            if (string.IsNullOrWhiteSpace(ConnectionNo)) return null;
            var name = ConnectionNo.Trim().Trim('{', '}').TrimStart('@', ':', '?');
            return Parameters[name];
        }

        /// <summary>Name of the variance column a compare drilldown adds.</summary>
        public static string VarianceColumnName
        {
            get { return ResourceHelper.GetString("InsightStrings", "Variance") ?? "Variance"; }
        }

        /// <summary>Name of the variance percentage column a compare drilldown adds.</summary>
        public static string VariancePercentColumnName
        {
            get { return ResourceHelper.GetString("InsightStrings", "VariancePercent") ?? "Variance %"; }
        }

        public new virtual XDIFObjectBase Clone()
        {
            return (XDIFObjectBase)MemberwiseClone();
        }

        protected override object CloneAsObj()
        {
            return Clone();
        }

        QueryInfo IXDIFObjectBase.Query { get { return QueryInfo; } }
        QueryInfo IXDIFObjectBase.ResultQuery { get { return ResultQueryInfo; } }
        QueryInfo IXDIFObjectBase.PrefetchQuery { get { return PrefetchQueryInfo; } }
        ParameterInfo[] IXDIFObjectBase.Parameters
        {
            get { return null; }
        }
    }
}
