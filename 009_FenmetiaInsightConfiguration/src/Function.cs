using System;
using Fenmetia.Insight.Interfaces.Excel;
using System.Linq;
using System.Collections.Generic;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Configuration of a worksheet function.
    /// </summary>
    public partial class Function : XDIFObjectBase, IFunction 
    {
        /// <summary>
        /// Max allowed count of parameters (now 30, but theoretically could be more)
        /// </summary>
        public const int MaxParamCount = 30;

        #region private member variables

        /// <summary>
        /// The execution mode (multithreading, singlethreading)
        /// </summary>
        private FunctionExecutionMode _executionMode = FunctionExecutionMode.Undefined;

        /// <summary>
        /// The return data type
        /// </summary>
        private DataType _returnDataType = DataType.Undefined;

        /// <summary>
        /// Flag that signals whether this function is an extension function or not
        /// </summary>
        private bool _extension;

        /// <summary>
        /// The aggregate client function (i.e. EXCEL aggregate if database returns individual values)
        /// </summary>
        private Aggregate _clientAggregate = Aggregate.None;

        /// <summary>
        /// Aggregation mode (before, after)
        /// </summary>
        private AggregationMode _clientAggregateMode = AggregationMode.Undefined;

        /// <summary>
        /// The DataItem from the result wich will be returned to the ribbon
        /// </summary>
        private string _returnItem;

        /// <summary>
        /// (Comma-seperated) list of indexes of result which will be returned to cell
        /// </summary>
        private string _returnIndex;

        /// <summary>
        /// All information related to this function - prevents duplication
        /// </summary>
        private FunctionInfo _functionInfo;

        private DrillDown _drillDown;

        private ICollection<DrillDown> _drilldowns;
        
        #endregion

        #region ctor
        /// <summary>
        /// Initializes a new instance of the <see cref="Function"/> class.
        /// </summary>
        /// <param name="functionInfo">The function sql info.</param>
        public Function(FunctionInfo functionInfo)
            : base(functionInfo)
        {
            // Simulate lazy init for drill downs
            _drillDown = null;
            // Both caches start null so the Drilldown and Drilldowns getters build them from the
            // function info on first read; a non-null value here would stop that.
            _drilldowns = null;

            // Kept because the drilldown getters, DrilldownMenuName, Clone and the IFunction
            // drilldown members read the info object itself rather than copied fields.
            _functionInfo = functionInfo;

            // Get simple properties
            _executionMode = functionInfo.ExecutionMode;
            // The raw values are stored, including Undefined and None; the public getters
            // substitute application defaults at read time, so changing the defaults changes
            // already built functions too.
            _returnDataType = functionInfo.ReturnDataType;
            _extension = functionInfo.Extension;
            _returnItem = functionInfo.ReturnItem;
            _returnIndex = functionInfo.ReturnIndex;
            _clientAggregate = functionInfo.ClientAggregate;
            _clientAggregateMode = functionInfo.ClientAggregateMode;
        }
        #endregion

        #region properties


        #region public properties

        /// <summary>
        /// Combines the given single drilldown (if not null) with the given drilldown array
        /// </summary>
        /// <param name="drilldowns">The drilldown list.</param>
        /// <param name="drilldown">The single drill down.</param>
        /// <returns>Joined result</returns>
        private DrillDown[] CombineDrillDowns(DrilldownInfo[] drilldowns, DrilldownInfo drilldown)
        {
            // The single drilldown goes first, so it always comes before the entries from the
            // "drilldowns" list. Either source may be null; with both null the result is an empty
            // array, never null.
            List<DrillDown> ul = new List<DrillDown>();

            if (drilldown != null)
                ul.Add(new DrillDown(drilldown));

            if (drilldowns != null)
                Array.ForEach(drilldowns, d => ul.Add(new DrillDown(d)));

            // Every created drilldown gets this function as parent before the array is handed out.
            ul.ForEach(d => d.SetParent(this));

            return ul.ToArray();
        }

        /// <summary>
        /// Gets the drill down function specified by the tag "drilldown".
        /// Alternatively use "drilldowns" to support multiple functions that
        /// return the drill down sql.
        /// ATTN: drilldowns are a seperate level now and have their very own
        /// tag - "drilldowns".
        /// </summary>
        public DrillDown Drilldown
        {
            get { 
                // Built lazily from the info object; if the info has no drilldown this keeps
                // returning null and retries on each read.
                if (_drillDown == null && _functionInfo.Drilldown != null) _drillDown = new DrillDown(_functionInfo.Drilldown);
                return _drillDown; 
            }
            protected set { _drillDown = value; }
        }

        /// <summary>
        /// Gets the drill down functions, including the single drill down.
        /// </summary>
        public ICollection<DrillDown> Drilldowns
        {
            get { 
                // Built once and cached. A set value from a merge replaces the cache, so later
                // reads no longer reflect the function info.
                return _drilldowns ?? (_drilldowns = CombineDrillDowns(_functionInfo.Drilldowns, _functionInfo.Drilldown)); 
            }
            protected set { _drilldowns = value; }
        }

        /// <summary>
        /// Gets/sets the ribbon button XML. The divider is the 
        /// value of the NameAndShare XDIF Object.
        /// </summary>
        public override string RibbonButtonXML
        {
            get
            {
                // The base XML is used as a format string: {0} takes the name, {1} the action and
                // {2} the image.
                return string.Format(base.RibbonButtonXML, Name, "FunctionsDynamicMenu_Action", "FunctionWizard");
            }
        }

        #endregion

        /// <summary>
        /// Gets whether the function is executed multithreaded
        /// </summary>
        public bool IsThreadSafe
        {
            // Uses the resolved ExecutionMode, so an Undefined mode falls back to the application
            // default before the comparison.
            get { return ExecutionMode == FunctionExecutionMode.MultiThreaded; }
        }

        /// <summary>
        /// Gets name for the associated drilldown menu
        /// </summary>
        public String DrilldownMenuName
        {
            get
            {
                // Blank or whitespace-only menu names fall back to the function name, which may be
                // upper-cased.
                return string.IsNullOrWhiteSpace(_functionInfo.DrillDownMenuName)
                           ? Name
                           : _functionInfo.DrillDownMenuName;
            }
        }

        /// <summary>
        /// Get Execution mode
        /// </summary>
        public FunctionExecutionMode ExecutionMode
        {
            // Undefined is never returned here; the application default is used instead. The
            // IFunction implementation returns the raw field instead.
            get { return (_executionMode == FunctionExecutionMode.Undefined) ? AppSettingshelpers.DefaultExecutionMode : _executionMode; }
            protected set { _executionMode = value; }
        }

        /// <summary>
        /// The return data type (text, float or integer)
        /// </summary>
        public DataType ReturnDataType
        {
            get { return _returnDataType; }
            protected set { _returnDataType = value; }
        }

        /// <summary>
        /// Client-side function that is applied to all return values incl. Drilldowns (i.e. when aggregating databse return values
        /// instead of using recordsets)
        /// </summary>
        public Aggregate ClientAggregate
        {
            // Both branches of this condition return the stored value unchanged, so the getter
            // behaves the same as returning the field.
            get { return (_clientAggregate == Aggregate.None && !string.IsNullOrWhiteSpace(ReturnIndex)) ? Aggregate.None : _clientAggregate; }
            
            protected set { _clientAggregate = value; }
        }

        /// <summary>
        /// Aggregation mode (before, after)
        /// </summary>
        public AggregationMode ClientAggregateMode
        {
            // Undefined is replaced by the application default. The IFunction implementation
            // returns the raw field instead, so a merge source can still carry Undefined.
            get { return (_clientAggregateMode == AggregationMode.Undefined) ? AppSettingshelpers.DefaultClientAggregateMode : _clientAggregateMode; }
            
            protected set { _clientAggregateMode = value; }
        }

        /// <summary>
        /// Columns wich will be returned from a DataReader
        /// </summary>
        public string ReturnItem
        {
            get { return _returnItem; }
            set { _returnItem = value; }
        }

        /// <summary>
        /// (Comma-seperated) list of indexes of result which will be returned to cell
        /// </summary>
        public string ReturnIndex
        {
            get { return _returnIndex; }
        }

        /// <summary>
        /// Flag to allow or deny editing
        /// NOTE: Editing is not possible when a function has a parameter of data type query.
        /// </summary>
        public override bool IsQueryEditPossible
        {
            get
            {
                // Editing needs a query that allows editing and no parameter of data type Query.
                // Unlike List, this ignores any AllowQueryEditing setting.
                return this.Query != null &&
                       this.Query.IsQueryEditPossible &&
                       !(
                            Parameters.Any(p => p.DataType == DataType.Query)
                        );
            }
        }

        /// <summary>
        /// Gets the name of the function
        /// </summary>
        public override string Name
        {
            get
            {
                // The configuration flag is read again on every access, so the case of the name
                // can change at runtime without rebuilding.
                return UpperCaseFunctionNames ? Microsoft.VisualBasic.Strings.UCase(base.Name) : base.Name;
            }
            set
            {
                base.Name = value;
            }
        }


        #endregion

        #region private helpers

        /// <summary>
        /// Value indicating if the function names should be upper case.
        /// </summary>
        internal static bool UpperCaseFunctionNames
        {
            get
            {
                bool value;
                // A missing or unparsable setting leaves value false, so names keep their
                // configured case.
                bool.TryParse(System.Configuration.ConfigurationManager.AppSettings["UpperCaseFunctionNames"], out value);
                return value;
            }
        }

        /// <summary>
        /// Clones this function info
        /// </summary>
        /// <returns>Function info</returns>
        public override XDIFObjectBase Clone()
        {
            // The clone starts from the same info object; the name and merged values are then
            // copied from this instance.
            Function f = new Function(_functionInfo);
            f.Name = this.Name;
            
            // The merge takes only values that are set on this instance, so Undefined and None
            // fields stay as they are in the new object.
            f.MergeWith(this);
            return f;
        }
        #endregion

        internal override void MergeWith(INamedConfigurationNode item)
        {
            // Lets a generic merge call reach the function-specific overload, which merges more
            // than the base class does.
            if (item is IFunction)
                MergeWith(item as IFunction);
            else
                base.MergeWith(item);
        }

        public void MergeWith(IFunction item)
        {
            base.MergeWith(item);

            // The source drilldown is taken from its IFunction view, which means the raw info and
            // not a merged object.
            if (item.Drilldown != null)
            {
                if (Drilldown == null)
                    Drilldown = new DrillDown(item.Drilldown);
                else
                    Drilldown.MergeWith(item.Drilldown);
            }

            if (item.Drilldowns != null)
            {
                NamedConfigurationNodeCollection<DrillDown> newCol = new NamedConfigurationNodeCollection<DrillDown>(this);

                // The source's drilldown infos are wrapped in new DrillDown objects, and the
                // merged result goes into a fresh collection owned by this function.
                var orgDrilldowns = item.Drilldowns.Select(drillDownInfo => new DrillDown(drillDownInfo));
                // Reading Drilldowns here builds the lazy cache first, if it is not built yet, so
                // the merge runs against the existing entries.
                newCol.AddRange(Drilldowns.MergeWith(orgDrilldowns), true);

                Drilldowns = newCol;
            }

            // Only fields the source actually sets overwrite ours; Undefined, None and blank
            // values keep the current settings.
            if (item.ExecutionMode != FunctionExecutionMode.Undefined &&
                item.ExecutionMode != this._executionMode)
            {
                this._executionMode = item.ExecutionMode;
            }

            if (item.ReturnDataType != DataType.Undefined &&
                item.ReturnDataType != this._returnDataType)
            {
                this._returnDataType = item.ReturnDataType;
            }

            if (item.ClientAggregate != Aggregate.None &&
                item.ClientAggregate != this._clientAggregate)
            {
                this._clientAggregate = item.ClientAggregate;
            }

            if (item.ClientAggregateMode != AggregationMode.Undefined &&
                item.ClientAggregateMode != this._clientAggregateMode)
            {
                this._clientAggregateMode = item.ClientAggregateMode;
            }

            // A blank ReturnItem in the source keeps the current one. ReturnIndex is never merged.
            if (!string.IsNullOrWhiteSpace(item.ReturnItem))
            {
                this._returnItem = item.ReturnItem;
            }
        }

        
        #region IFunction Members
        /// <summary>
        /// Gets the execution mode (multithreading, singlethreading)
        /// </summary>
        FunctionExecutionMode IFunction.ExecutionMode
        {
            get { return _executionMode; }
        }
        /// <summary>
        /// The return data type (text, float or integer)
        /// </summary>
        DataType IFunction.ReturnDataType
        {
            get { return this._returnDataType; }
        }
        DrilldownInfo IFunction.Drilldown
        {
            get { return _functionInfo.Drilldown; }
        }

        DrilldownInfo[] IFunction.Drilldowns
        {
            get { return _functionInfo.Drilldowns; }
        }
        /// <summary>
        /// Client-side function that is applied to all return values 
        /// (i.e. when aggregating databse return values
        /// instead of using recordsets)
        /// </summary>
        Aggregate IFunction.ClientAggregate
        {
            get { return _clientAggregate; }
        }

        /// <summary>
        /// Aggregation mode (before, after)
        /// </summary>
        AggregationMode IFunction.ClientAggregateMode
        {
            get { return _clientAggregateMode; }
        }

        /// <summary>
        /// Columns wich will be returned from a DataReader
        /// </summary>
        string IFunction.ReturnItem
        {
            get { return _returnItem; }
        }
        #endregion
    }
}
