/*
 * Holds one parameter's configuration and its runtime values. The constructors set the first
 * values, usually by copying another parameter definition. MergeWith then fills gaps from the
 * matching entry in ConfigurationManager.Instance.ParameterInfos, or from extension definitions,
 * which may override values already set. Flags such as required, visible and multi-value are kept
 * as raw strings and parsed on every read, with fallbacks when they are empty or unparsable.
 * SetParent must run once the node is placed in the tree, because connection detection and the
 * data-type and visibility defaults all read the ancestors. EvalValue later turns the raw user
 * value into a typed value according to DataType.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using System.Xml;
using Fenmetia.Insight.Interfaces.Excel;

namespace Fenmetia.Insight.Configuration
{

    public partial class Parameter : NamedConfigurationNode, IParameter
    {

        #region Fields

        private DataType _dataType = DataType.Default;
        private string _displayName;
        private string _description;
        private string _defaultValue;
        private string _previewValue;
        /// <summary>
        /// Visible, required and multi-value flags stay as text so that an empty value can be told
        /// apart from an explicit false; the properties below parse them.
        /// </summary>
        private string _visible;
        private ParameterType _type;
        private ParameterLookupInfo _lookupInfo;
        /// <summary>
        /// Used only when no lookup info exists; Lookup blocks on it the first time it is read.
        /// </summary>
        private Task<ParameterLookup> _generateLookupTask;
        private string _prefetchItem;
        private bool _prefetch;
        private PrefetchMode _prefetchMode;
        private string _required;
        private string _allowMultipleValues;
        private IArgument _userValue;
        private object _queryValue;
        private ParameterLookup _lookup;
        /// <summary>
        /// Null until a connection number on the grandparent has been checked; after that the
        /// answer is cached.
        /// </summary>
        private bool? _isConnectionParam;
        private ExpressionInfo _expression;
        private string _tableTypeName;
        private SaveLocation _saveLocation;
        private ClientAggregationAction _clientAggregationAction;
        /// <summary>
        /// int.MaxValue marks "no explicit order", which MergeWith treats as unset and sorting
        /// places last.
        /// </summary>
        private int _parameterOrder = int.MaxValue;
        private bool _HasResolvedUserValue;
        private string _IndexBasedPrefetchItem;

        #endregion

        #region Constructors

        public Parameter(string name)
            : base(name)
        {
        }

        /// <summary>
        /// XmlConvert yields "true"/"false" and bool.ToString yields "True"/"False"; bool.TryParse
        /// accepts both, so IsVisible and IsRequired read either form.
        /// </summary>
        internal Parameter(string name, string displayName, DataType dataType, bool visible, bool required)
            : base(name)
        {
            _displayName = displayName;
            _visible = XmlConvert.ToString(visible);
            _dataType = dataType;
            _required = required.ToString();
        }

        public Parameter(string name, string displayName, DataType dataType, bool visible, bool required, ParameterLookup lookup)
            : this(name, displayName, dataType, visible, required)
        {
            _lookup = lookup;
            // The lookup is dereferenced here, so it must not be null; this parameter becomes its
            // parent.
            lookup.SetParent(this);
        }

        public Parameter(string name, string displayName, DataType dataType, bool visible, bool required, Task<ParameterLookup> lookupTask)
            : this(name, displayName, dataType, visible, required)
        {
            _generateLookupTask = lookupTask;
        }

        public Parameter(IParameterBase IParameterBase)
            : this(string.Intern(IParameterBase.Name))
        {
            // string.Intern throws on null, so optional strings are interned only when present;
            // the name is interned unchecked and must be non-null.
            if (IParameterBase.DefaultValue != null) _defaultValue = string.Intern(IParameterBase.DefaultValue);
            if (IParameterBase.DisplayName != null) _displayName = string.Intern(IParameterBase.DisplayName);
            _required = IParameterBase.Required;
            _allowMultipleValues = IParameterBase.AllowMultipleValues;
            _saveLocation = IParameterBase.SaveLocation;
            _visible = IParameterBase.Visible;
        }

        public Parameter(IParameter IParameter)
            : this(string.Intern(IParameter.Name))
        {
            _dataType = IParameter.DataType;
            if (IParameter.DefaultValue != null) _defaultValue = string.Intern(IParameter.DefaultValue);
            if (IParameter.PreviewValue != null) _previewValue = string.Intern(IParameter.PreviewValue);
            if (IParameter.Description != null) _description = string.Intern(IParameter.Description);
            if (IParameter.DisplayName != null) _displayName = string.Intern(IParameter.DisplayName);
            _lookupInfo = IParameter.Lookup;
            _type = IParameter.Type;
            _visible = IParameter.Visible;
            if (IParameter.PrefetchItem != null) _prefetchItem = string.Intern(IParameter.PrefetchItem);
            if (IParameter.TableTypeName != null) _tableTypeName = string.Intern(IParameter.TableTypeName);
            _prefetch = IParameter.Prefetch;
            _prefetchMode = IParameter.PrefetchMode;
            _required = IParameter.Required;
            _allowMultipleValues = IParameter.AllowMultipleValues;
            _expression = IParameter.Expression;
            _saveLocation = IParameter.SaveLocation;
            _clientAggregationAction = IParameter.ClientAggregationAction;
            _parameterOrder = IParameter.ParameterOrder;

            // Values from the source were copied first, so the reference entry only fills blanks
            // or, if it is an extension, overrides as MergeWith allows. The cast picks the
            // IParameter overload directly.
            Parameter referenceParameter = ConfigurationManager.Instance.ParameterInfos[IParameter.Name];
            if (referenceParameter != null)
            {
                MergeWith((IParameter)referenceParameter);
            }
        }

        private Parameter(string name, DataType dataType, bool visible, bool required, string displayName, string description, ParameterType type)
            : this(name)
        {
            _visible = XmlConvert.ToString(visible);
            _required = required.ToString();
            _displayName = displayName;
            _description = description;
            _type = type;
            _dataType = dataType;
        }

        #endregion

        #region Properties

        public IArgument UserValue
        {
            get
            {
                // Created on first use with a null value, so callers can always set
                // UserValue.Value without a null check.
                if (_userValue == null) _userValue = ExcelProviders.Application.CreateArgument(null);
                return _userValue;
            }
        }

        public bool HasResolvedUserValue
        {
            get { return _HasResolvedUserValue; }
            set { _HasResolvedUserValue = value; }
        }

        public object QueryValue
        {
            get { return _queryValue; }
            internal set { _queryValue = value; }
        }

        #endregion

        #region IParameter Members

        public DataType DataType
        {
            get { return _dataType; }
        }

        public string DefaultValue
        {
            get { return _defaultValue; }
        }

        public string PreviewValue
        {
            get
            {
                // Blank or whitespace-only preview text falls back to the default value.
                if (string.IsNullOrWhiteSpace(_previewValue))
                    return _defaultValue;
                else
                    return _previewValue;
            }
        }

        public string Description
        {
            get { return _description; }
        }

        public string DisplayName
        {
            get
            {
                if (string.IsNullOrEmpty(_displayName))
                    return Name;
                else
                    return _displayName;
            }
        }

        ParameterLookupInfo IParameter.Lookup
        {
            get { return _lookupInfo; }
        }

        public ParameterLookup Lookup
        {
            get
            {
                // The built lookup is cached. Lookup info wins over the task. Reading the task's
                // Result blocks until it finishes and rethrows any failure wrapped in an
                // AggregateException. If neither source exists, null is returned and the check
                // repeats on the next read.
                if (_lookup == null)
                {
                    if (_lookupInfo != null)
                        _lookup = new ParameterLookup(_lookupInfo);
                    else if (_generateLookupTask != null)
                        _lookup = _generateLookupTask.Result;
                    if (_lookup != null) _lookup.SetParent(this);
                }

                return _lookup;
            }
        }

        public bool RequiredForPrefetch
        {
            get
            {
                // Index-type parameters always count as required for prefetch; otherwise the
                // parameter must be both required and visible. The non-short-circuit operators
                // evaluate both sides but give the same result.
                if (Type == ParameterType.RowIndex | Type == ParameterType.ColumnIndex)
                    return true;
                else if (IsRequired & IsVisible)
                    return true;
                else
                    return false;
            }
        }

        public bool RequiredForResult
        {
            get
            {
                // Mirror of RequiredForPrefetch, except that index-type parameters are never
                // required for the result.
                if (Type == ParameterType.RowIndex | Type == ParameterType.ColumnIndex)
                    return false;
                else if (IsRequired & IsVisible)
                    return true;
                else
                    return false;
            }
        }

        public string IndexBasedPrefetchItem
        {
            get { return _IndexBasedPrefetchItem; }
            set { _IndexBasedPrefetchItem = value; }
        }

        public bool IsRequired
        {
            get
            {
                bool res;
                // An empty or unparsable flag makes the parameter required only when it has no
                // default. For example, a null flag with DefaultValue "5" gives false, and a null
                // flag with no default gives true.
                if (bool.TryParse(_required, out res))
                    return res;
                else if (DefaultValue == null)
                    return true;
                return false;
            }
        }

        public bool IsVisible
        {
            get
            {
                bool res;
                // Parameters are visible unless the flag parses as false.
                if (bool.TryParse(_visible, out res))
                    return res;
                else
                    return true;
            }
        }

        public bool AllowMultipleValues
        {
            get
            {
                bool result;
                // Without an explicit flag, only Array parameters accept several values.
                if (bool.TryParse(_allowMultipleValues, out result))
                    return result;
                else
                    return (DataType == DataType.Array);
            }
        }

        public bool IsConnectionParam
        {
            get
            {
                // The value is cached only once a parent chain with a connection number exists, so
                // reads made before SetParent return false and are retried later.
                if (!_isConnectionParam.HasValue && this.Parent != null &&
                    this.Parent.Parent is IXDIFObjectBase &&
                    !string.IsNullOrEmpty(((IXDIFObjectBase)this.Parent.Parent).ConnectionNo))
                {
                    // Case-insensitive suffix match. For example, ConnectionNo "@ConnId" and Name
                    // "connid" give true.
                    _isConnectionParam = ((IXDIFObjectBase)Parent.Parent).ConnectionNo.EndsWith(Name, StringComparison.OrdinalIgnoreCase);
                }
                if (_isConnectionParam.HasValue) return _isConnectionParam.Value; else return false;
            }
        }

        public bool Prefetch
        {
            get { return _prefetch; }
        }

        public PrefetchMode PrefetchMode
        {
            get { return _prefetchMode; }
        }

        public ExpressionInfo Expression
        {
            get { return _expression; }
            protected set { _expression = value; }
        }

        ExpressionInfo IParameterBase.Expression
        {
            get { return _expression; }
        }

        public SaveLocation SaveLocation
        {
            get { return _saveLocation; }
        }

        public string PrefetchItem
        {
            get
            {
                // When prefetch is on and no item is configured, the parameter's own name becomes
                // the prefetch item and is stored for later reads.
                if (string.IsNullOrWhiteSpace(_prefetchItem) && _prefetch) _prefetchItem = Name;
                return _prefetchItem;
            }
        }

        public ParameterType Type
        {
            get { return _type; }
        }

        public string Visible
        {
            get { return _visible; }
        }

        public string Required
        {
            get { return _required; }
        }

        string IParameterBase.AllowMultipleValues
        {
            get { return _allowMultipleValues; }
        }

        public string TableTypeName
        {
            get { return _tableTypeName; }
        }

        public ClientAggregationAction ClientAggregationAction
        {
            get
            {
                // Undefined is reported as Include, so callers never see Undefined.
                if (_clientAggregationAction == ClientAggregationAction.Undefined)
                    return ClientAggregationAction.Include;
                else
                    return _clientAggregationAction;
            }
        }

        internal int ParameterOrder
        {
            get { return _parameterOrder; }
        }

        int IParameter.ParameterOrder
        {
            get { return ParameterOrder; }
        }

        #endregion

        internal override int Order
        {
            // Parameters without an explicit order sort after all ordered ones.
            get { return ParameterOrder; }
        }

        internal void SetPrefetchItem(string prefetchItem)
        {
            _prefetchItem = prefetchItem;
        }

        internal override void MergeWith(INamedConfigurationNode item)
        {
            if (item is IParameter)
            {
                // IParameter items use the field-by-field merge below; other nodes fall back to
                // the base merge.
                this.MergeWith((IParameter)item);
                return;
            }
            base.MergeWith(item);
        }

        public void MergeWith(IParameter item)
        {
            if (item == null) return;

            // An item counts as an extension if it is flagged itself or if its XDIFObjectBaseInfo
            // ancestor is an extension.
            bool isExtension = item.Extension;
            if (!isExtension) isExtension = item.GetParent<XDIFObjectBaseInfo>()?.IsExtension ?? false;

            // Each field follows the same rule: take the item's value when ours is unset or blank,
            // or when the item is an extension with a non-blank value. For example, our default
            // "1" stays against a normal item's "2" but becomes "2" for an extension.
            if (_dataType == DataType.Default || (isExtension && item.DataType != DataType.Default)) _dataType = item.DataType;
            if (string.IsNullOrWhiteSpace(_defaultValue) || (isExtension && !string.IsNullOrWhiteSpace(item.DefaultValue))) _defaultValue = item.DefaultValue;
            if (string.IsNullOrWhiteSpace(_previewValue) || (isExtension && !string.IsNullOrWhiteSpace(item.PreviewValue))) _previewValue = item.PreviewValue;
            if (string.IsNullOrWhiteSpace(_description) || (isExtension && !string.IsNullOrWhiteSpace(item.Description))) _description = item.Description;
            if (string.IsNullOrWhiteSpace(_displayName) || (isExtension && !string.IsNullOrWhiteSpace(item.DisplayName))) _displayName = item.DisplayName;
            // The name is only filled, never overridden.
            if (string.IsNullOrWhiteSpace(Name)) Name = item.Name;
            if (string.IsNullOrWhiteSpace(_required) || (isExtension && !string.IsNullOrWhiteSpace(item.Required))) _required = item.Required;
            if (string.IsNullOrWhiteSpace(_allowMultipleValues) || (isExtension && !string.IsNullOrWhiteSpace(item.AllowMultipleValues))) _allowMultipleValues = item.AllowMultipleValues;
            if (_type == ParameterType.None || (isExtension && item.Type != ParameterType.None)) _type = item.Type;
            bool visibleValue;
            // A visibility value is copied only if it parses as a boolean, and then only when ours
            // does not parse or the item is an extension; visibleValue is just scratch space for
            // the parse.
            if (bool.TryParse(item.Visible, out visibleValue))
            {
                if (isExtension || !bool.TryParse(_visible, out visibleValue)) _visible = item.Visible;
            }
            // Lookup info is never replaced once set, even by an extension.
            if (item.Lookup != null && _lookupInfo == null) _lookupInfo = item.Lookup;
            if (item.Expression != null)
            {
                if (isExtension || _expression == null) _expression = item.Expression;
            }
            if (item.ClientAggregationAction != ClientAggregationAction.Undefined)
            {
                if (isExtension || _clientAggregationAction == ClientAggregationAction.Undefined) _clientAggregationAction = item.ClientAggregationAction;
            }

            // An explicit order (below int.MaxValue) that differs from ours is taken when ours is
            // unset or the item is an extension. For example, ours int.MaxValue and the item's 3
            // give 3, and the owning collection is then told to reposition this item.
            if (item.ParameterOrder != _parameterOrder && item.ParameterOrder < int.MaxValue)
            {
                if (isExtension || _parameterOrder == int.MaxValue)
                {
                    _parameterOrder = item.ParameterOrder;
                    var parameters = this.Parent as ParameterCollection;
                    if (parameters != null) parameters.HandleItemReorder(this);
                }
            }

        }

        public Parameter Clone()
        {
            // The copy constructor also re-merges with the registry entry; the user and query
            // values are then copied over, and attaching the same parent reruns the SetParent
            // defaults.
            Parameter param = new Parameter(this);
            param.UserValue.Value = UserValue.Value;
            param.QueryValue = QueryValue;
            param.SetParent(this.Parent);
            return param;
        }

        protected override object CloneAsObj()
        {
            return this.Clone();
        }

        /// <summary>
        /// Returns true when a non-null, non-collection user value was processed, and false when
        /// the value is null or already a collection.
        /// </summary>
        internal bool EvalValue(IEnumerable<Parameter> parameters, string prefix, int maxIterations)
        {
            //properly replace subordinated parameter tokens before final eval
            if (UserValue.Value != null)
            {
                string valueString = UserValue.Value.ToString();
                // Tokens with the given prefix are first replaced using the other parameters, so
                // that evaluation below sees resolved text.
                if (valueString.Contains(prefix))
                {
                    UserValue.Value = FormatStringManager.ReplaceParameterTokens(this, valueString, parameters, prefix, maxIterations, false);
                }
            }
            if (UserValue.Value != null && !(UserValue.Value is ICollection))
            {

                try
                {
                    string value = UserValue.Value.ToString();

                    // Array-formatted text is resolved by the application against DataType, and
                    // the type-specific evaluation is skipped.
                    if (UserValuesManager.IsArrayString(value))
                    {
                        UserValue.Value = ExcelProviders.Application.ResolveUserValue(value, DataType);
                        return true;
                    }

                    switch (DataType)
                    {
                        case DataType.Default:
                        case DataType.Range:
                            {
                                // The evaluated object is coerced in this order: boolean text,
                                // error value, numeric (converted to double), then date text;
                                // anything else stays as evaluated.
                                UserValue.Value = Evaluator.EvalToObject(value);
                                bool blnRes;
                                DateTime dateRes;
                                if (bool.TryParse(UserValue.Value.ToString(), out blnRes))
                                    UserValue.Value = blnRes;
                                else if (UserValuesManager.IsError(UserValue.Value, true))
                                    UserValue.Value = UserValuesManager.ResolveError(UserValue.Value);
                                else if (Microsoft.VisualBasic.Information.IsNumeric(UserValue.Value))
                                    UserValue.Value = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(UserValue.Value);
                                else if (DateTime.TryParse(UserValue.Value.ToString(), out dateRes))
                                    UserValue.Value = dateRes;
                                break;
                            }
                        case DataType.Number:
                            UserValue.Value = Evaluator.EvalToDouble(value);
                            break;
                        case DataType.String:
                        case DataType.ADODBConnection:
                            {
                                string result = Evaluator.EvalToString(value);
                                int resultError;
                                // An integer result that matches a defined xlError member becomes
                                // the corresponding error value; any other result stays as text.
                                if (int.TryParse(result, out resultError) && Enum.IsDefined(typeof(xlError), resultError))
                                    UserValue.Value = UserValuesManager.ResolveError(resultError);
                                else
                                    UserValue.Value = result;
                                break;
                            }
                        case DataType.DateTime:
                        case DataType.TableType: //some functions may return a double
                            {
                                string dateString = Evaluator.EvalToString(value);
                                DateTime result;
                                // Direct date parsing is tried first, then the type converter; if
                                // neither yields a DateTime, the value is cleared to null.
                                if (DateTime.TryParse(dateString, out result))
                                    UserValue.Value = result;
                                else if (DataTypeConvertor.Convert(dateString, DataType) is DateTime)
                                    UserValue.Value = DataTypeConvertor.Convert(dateString, DataType);
                                else
                                    UserValue.Value = null;
                                break;
                            }
                        // Array values are left unchanged here.
                        case DataType.Array: //Array with only 1 element will be evaluted as string
                            break;
                        case DataType.Boolean:
                            {
                                string boolString = Evaluator.EvalToString(value);
                                bool result;
                                // Same pattern as the date case: parse, then try the converter,
                                // else null.
                                if (bool.TryParse(boolString, out result))
                                    UserValue.Value = result;
                                else if (DataTypeConvertor.Convert(boolString, DataType) is bool)
                                    UserValue.Value = DataTypeConvertor.Convert(boolString, DataType);
                                else
                                    UserValue.Value = null;
                                break;
                            }
                    }

                }
                catch (Exception ex)
                {
                    // Any evaluation failure is wrapped with the expression text and parameter
                    // name.
                    throw new InsightException("Failed to evaluate expression: " + UserValue.Value.ToString() + " for parameter " + Name, ex);
                }
                return true;
            }
            return false;
        }

        public override void SetParent(IConfigurationNode value)
        {
            // The base attachment must come first, because IsConnectionParam and GetParent read
            // the new parent chain.
            base.SetParent(value);
            if (_dataType == DataType.Default && IsConnectionParam)
            {
                // A connection parameter with no explicit type is treated as a number.
                _dataType = DataType.Number;
            }
            if (string.IsNullOrWhiteSpace(_visible) && this.GetParent<IQuery>() != null)
            {
                // Parameters under a query are hidden unless visibility was set explicitly.
                _visible = XmlConvert.ToString(false);
            }
        }

        public void SetValuesFromDataRow(DataRow row, DataColumn column)
        {
            UserValue.Value = row[column];
            // DBNull is kept as is; any other cell value is converted to this parameter's
            // DataType.
            if (UserValue.Value != DBNull.Value)
            {
                UserValue.Value = DataTypeConvertor.Convert(UserValue.Value, DataType);
            }
            // The query value mirrors the user value, so both hold the row's converted value.
            QueryValue = UserValue.Value;
        }

    }

}
