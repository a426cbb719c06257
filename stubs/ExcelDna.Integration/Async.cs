// Stands in for Excel-DNA's async support (ExcelDna.Integration): macros queued from any thread
// to run on Excel's main thread when Excel is ready (QueueAsMacro), and worksheet functions
// that stream values from an observable (Observe). host/InsightHost runs the queue between
// commands, as Excel does when it is idle.
using System;
using System.Collections.Concurrent;
using System.Linq;

namespace ExcelDna.Integration
{
    public delegate void ExcelAction();

    public interface IExcelObserver
    {
        void OnCompleted();
        void OnError(Exception exception);
        void OnNext(object value);
    }

    public interface IExcelObservable
    {
        IDisposable Subscribe(IExcelObserver observer);
    }

    public static class ExcelAsyncUtil
    {
        private static readonly ConcurrentQueue<ExcelAction> _macros = new ConcurrentQueue<ExcelAction>();
        private static readonly ConcurrentDictionary<string, Stream> _streams = new ConcurrentDictionary<string, Stream>();

        /// <summary>Queues <paramref name="action"/> to run on Excel's main thread once Excel is ready.</summary>
        public static void QueueAsMacro(ExcelAction action) => _macros.Enqueue(action);

        /// <summary>
        /// Runs the macros queued so far, in order, on the calling (main) thread; those they queue
        /// wait for the next call. Returns how many ran. The host calls this when Excel is ready.
        /// </summary>
        public static int RunQueuedMacros(Action<Exception> onError)
        {
            int count = _macros.Count, ran = 0;
            while (ran < count && _macros.TryDequeue(out var macro))
            {
                ran++;
                try { macro(); }
                catch (Exception ex) { onError(ex); }
            }
            return ran;
        }

        /// <summary>
        /// The streamed result of a worksheet function: one subscription per function name and
        /// parameters, made the first time; #N/A until the first value, then the latest value.
        /// Each new value queues a recalculation, so the cell asks again.
        /// </summary>
        public static object Observe(string callerFunctionName, object callerParameters, Func<IExcelObservable> observableSource)
        {
            var key = callerFunctionName + "|" + KeyOf(callerParameters);
            var stream = _streams.GetOrAdd(key, _ => new Stream());
            lock (stream)
            {
                if (!stream.Subscribed)
                {
                    stream.Subscribed = true;
                    stream.Subscription = observableSource().Subscribe(stream);
                }
                return stream.Value;
            }
        }

        private static string KeyOf(object parameters) =>
            parameters is Array a ? string.Join("|", a.Cast<object>().Select(KeyOf)) : Convert.ToString(parameters);

        private sealed class Stream : IExcelObserver
        {
            public bool Subscribed;
            public IDisposable Subscription;
            public object Value = ExcelError.ExcelErrorNA;

            public void OnNext(object value) => Set(value);
            public void OnError(Exception exception) => Set(ExcelIntegration.HandleUnhandledException(exception));
            public void OnCompleted() { }

            private void Set(object value)
            {
                lock (this) Value = value;
                QueueAsMacro(() => ExcelDnaUtil.Application?.GetType().GetMethod("Calculate", Type.EmptyTypes)?.Invoke(ExcelDnaUtil.Application, null));
            }
        }
    }
}
