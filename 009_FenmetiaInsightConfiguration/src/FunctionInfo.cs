/*
 * Holds one function's configuration, which XmlSerializer reads and writes: scalar settings become
 * attributes, the single drilldown becomes a DrillDown element, and the list of drilldowns becomes
 * DrillDown items inside a DrillDowns wrapper. The IFunction members return the same values
 * read-only, so code holding only the interface cannot change them. ExecutionMode is the one
 * stored threading setting. IsThreadSafe is derived from it and can only fill it in while it is
 * still NotSet.
 */
using System.Windows.Forms;
using Fenmetia.Insight.Interfaces.Excel;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration {
    public class FunctionInfo : XDIFObjectBaseInfo, IFunction {
        private DrilldownInfo _drillDown;
        private string _DrillDownMenuName;

        private FunctionExecutionMode _ExecutionMode;
        private Fenmetia.Insight.Interfaces.Excel.DataType _ReturnDataType;
        private Aggregate _ClientAggregate;
        private AggregationMode _ClientAggregateMode;
        private string _ReturnItem;
        private string _ReturnIndex;
        private DrilldownInfo[] _Drilldowns;


        public FunctionInfo() {
        }

        [XmlAttribute]
        public string DrillDownMenuName {
            get {
                return _DrillDownMenuName;
            }
            set {
                _DrillDownMenuName = value;
            }
        }

        [XmlElement("DrillDown")]
        public DrilldownInfo Drilldown {
            get {
                return _drillDown;
            }
            set {
                // Gives the child a back-reference to this function before storing it; a null
                // value skips the call and just clears the field.
                if (value != null) value.SetParent(this);
                _drillDown = value;
            }
        }

        [XmlAttribute]
        public bool IsThreadSafe {
            get {
                // Only MultiThreaded reads as thread-safe; NotSet and SingleThreaded both return
                // false.
                return ExecutionMode == FunctionExecutionMode.MultiThreaded;
            }
            set {
                // The guard makes an ExecutionMode already chosen win, so assigning IsThreadSafe
                // after it is set does nothing. Example: NotSet with true gives MultiThreaded,
                // NotSet with false gives SingleThreaded, and SingleThreaded with true stays
                // SingleThreaded.
                if (ExecutionMode == FunctionExecutionMode.NotSet) {
                    // SingleThreaded is set first so that false still moves the mode off NotSet;
                    // any later IsThreadSafe assignment is then ignored.
                    ExecutionMode = FunctionExecutionMode.SingleThreaded;
                    if (value) {
                        ExecutionMode = FunctionExecutionMode.MultiThreaded;
                    }
                }
            }
        }

        [XmlAttribute]
        public FunctionExecutionMode ExecutionMode {
            get {
                return _ExecutionMode;
            }
            set {
                _ExecutionMode = value;
            }
        }

        [XmlAttribute]
        public Fenmetia.Insight.Interfaces.Excel.DataType ReturnDataType {
            get {
                return _ReturnDataType;
            }
            set {
                _ReturnDataType = value;
            }
        }

        [XmlAttribute]
        public Aggregate ClientAggregate {
            get {
                return _ClientAggregate;
            }
            set {
                _ClientAggregate = value;
            }
        }

        [XmlAttribute]
        public AggregationMode ClientAggregateMode {
            get {
                return _ClientAggregateMode;
            }
            set {
                _ClientAggregateMode = value;
            }
        }

        [XmlAttribute]
        public string ReturnItem {
            get {
                return _ReturnItem;
            }
            set {
                _ReturnItem = value;
            }
        }


        [XmlAttribute]
        public string ReturnIndex {
            get {
                return _ReturnIndex;
            }
            set {
                _ReturnIndex = value;
            }
        }

        /// <summary>
        /// Each entry is written as a DrillDown element under DrillDowns, the same element name the
        /// single Drilldown property uses directly under the function; an absent DrillDowns element
        /// leaves the array null.
        /// </summary>
        [XmlArrayItem("DrillDown")]
        [XmlArray("DrillDowns")]
        public DrilldownInfo[] Drilldowns {
            get {
                return _Drilldowns;
            }
            set {
                _Drilldowns = value;
            }
        }

        /// <summary>
        /// The explicit IFunction implementations from here on are getters only and forward to the
        /// public properties above.
        /// </summary>
        FunctionExecutionMode IFunction.ExecutionMode {
            get {
                return ExecutionMode;
            }
        }

        Fenmetia.Insight.Interfaces.Excel.DataType IFunction.ReturnDataType {
            get {
                return ReturnDataType;
            }
        }

        DrilldownInfo IFunction.Drilldown {
            get {
                return Drilldown;
            }
        }

        Aggregate IFunction.ClientAggregate {
            get {
                return ClientAggregate;
            }
        }

        AggregationMode IFunction.ClientAggregateMode {
            get {
                return ClientAggregateMode;
            }
        }

        string IFunction.ReturnItem {
            get {
                return ReturnItem;
            }
        }

        DrilldownInfo[] IFunction.Drilldowns {
            get {
                return Drilldowns;
            }
        }

        string IFunction.DrilldownMenuName {
            get {
                return DrillDownMenuName;
            }
        }

        string IFunction.ReturnIndex {
            get {
                return ReturnIndex;
            }
        }
    }
}
