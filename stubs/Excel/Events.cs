// Stands in for Excel's AppEvents connection point: the COM channel through which Excel calls an
// advised sink's AppEvents methods (SheetChange, WorkbookOpen, ...). The sink's interface is found
// by Excel's AppEvents IID and its methods are called by name, as a dispatch call would.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices.ComTypes;

namespace Excel
{
    internal sealed class AppEventsConnectionPoint : IConnectionPoint
    {
        /// <summary>Excel's AppEvents dispinterface.</summary>
        public static readonly Guid AppEventsIid = new Guid("00024413-0000-0000-C000-000000000046");

        private readonly ApplicationClass _app;
        private readonly Dictionary<int, object> _sinks = new Dictionary<int, object>();
        private int _nextCookie = 1;

        public AppEventsConnectionPoint(ApplicationClass app) { _app = app; }

        public void GetConnectionInterface(out Guid pIID) => pIID = AppEventsIid;

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => ppCPC = _app;

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            pdwCookie = _nextCookie++;
            _sinks.Add(pdwCookie, pUnkSink);
        }

        public void Unadvise(int dwCookie)
        {
            if (!_sinks.Remove(dwCookie)) throw new ArgumentException("Unknown connection cookie", nameof(dwCookie));
        }

        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotImplementedException();

        public void Fire(string name, object[] args)
        {
            foreach (var sink in _sinks.Values.ToList())
            {
                var method = FindMethod(sink.GetType(), name);
                if (method == null) continue; // the sink does not listen to this event
                try
                {
                    method.Invoke(sink, args);
                }
                catch (TargetInvocationException ex) when (ex.InnerException != null)
                {
                    System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                }
            }
        }

        private static MethodInfo FindMethod(Type sinkType, string name)
        {
            foreach (var itf in sinkType.GetInterfaces())
            {
                if (itf.GUID != AppEventsIid) continue;
                var m = itf.GetMethod(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (m != null) return m;
            }
            return null;
        }
    }
}
