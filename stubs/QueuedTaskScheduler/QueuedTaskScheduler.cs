// Stand-in for QueuedTaskScheduler (System.Threading.Tasks.Schedulers, ParallelExtensionsExtras):
// a scheduler that runs at most a given number of tasks at once on a target scheduler, taking
// queued work from priority queues (a lower priority number runs first; queues of the same
// priority take turns). Only the members 010's LocalDataEngine calls.
using System.Collections.Generic;
using System.Linq;

namespace System.Threading.Tasks.Schedulers
{
    public sealed class QueuedTaskScheduler : TaskScheduler, IDisposable
    {
        private readonly TaskScheduler _targetScheduler;
        private readonly int _concurrencyLevel;
        private readonly object _lock = new object();
        private readonly List<QueuedTaskSchedulerQueue> _queues = new List<QueuedTaskSchedulerQueue>();
        private readonly Queue<Task> _ownQueue = new Queue<Task>();
        private int _runningWorkers;
        private int _nextTurn;
        private bool _disposed;

        [ThreadStatic] private static bool _onWorker;

        public QueuedTaskScheduler() : this(TaskScheduler.Default, 0) { }

        public QueuedTaskScheduler(TaskScheduler targetScheduler, int maxConcurrencyLevel)
        {
            if (targetScheduler == null) throw new ArgumentNullException(nameof(targetScheduler));
            if (maxConcurrencyLevel < 0) throw new ArgumentOutOfRangeException(nameof(maxConcurrencyLevel));
            _targetScheduler = targetScheduler;
            // Unlike the library, which also lowers the level to the target scheduler's
            // MaximumConcurrencyLevel when that is positive and smaller, this stub keeps the given
            // level, or ProcessorCount for 0, whatever the target allows.
            _concurrencyLevel = maxConcurrencyLevel == 0 ? Environment.ProcessorCount : maxConcurrencyLevel;
        }

        public override int MaximumConcurrencyLevel => _concurrencyLevel;

        /// <summary>Creates a queue of the given priority (lower runs first) feeding this scheduler.</summary>
        public TaskScheduler ActivateNewQueue(int priority)
        {
            var queue = new QueuedTaskSchedulerQueue(priority, this);
            lock (_lock)
            {
                _queues.Add(queue);
                // stable order by priority
                var ordered = _queues.OrderBy(q => q.Priority).ToList();
                _queues.Clear();
                _queues.AddRange(ordered);
            }
            return queue;
        }

        protected override void QueueTask(Task task)
        {
            if (_disposed) throw new ObjectDisposedException(GetType().Name);
            lock (_lock) _ownQueue.Enqueue(task);
            StartWorkerIfRoom();
        }

        internal void Notify() => StartWorkerIfRoom();

        private void StartWorkerIfRoom()
        {
            lock (_lock)
            {
                if (_runningWorkers >= _concurrencyLevel || !HasWork()) return;
                _runningWorkers++;
            }
            // Workers block for as long as their queries run, so each gets its own thread on the default scheduler.
            Task.Factory.StartNew(Work, CancellationToken.None, TaskCreationOptions.LongRunning, _targetScheduler);
        }

        private bool HasWork() => _ownQueue.Count > 0 || _queues.Any(q => q.Count > 0);

        private void Work()
        {
            _onWorker = true;
            try
            {
                while (true)
                {
                    Task next;
                    QueuedTaskSchedulerQueue from;
                    lock (_lock)
                    {
                        if (!TryTakeNext(out next, out from))
                        {
                            _runningWorkers--;
                            return;
                        }
                    }
                    if (from != null) from.Run(next); else TryExecuteTask(next);
                }
            }
            finally { _onWorker = false; }
        }

        // Called under _lock: own queue first, then the highest-priority queue holding work,
        // taking turns among queues of equal priority.
        private bool TryTakeNext(out Task task, out QueuedTaskSchedulerQueue from)
        {
            from = null;
            if (_ownQueue.Count > 0) { task = _ownQueue.Dequeue(); return true; }
            foreach (var group in _queues.GroupBy(q => q.Priority))
            {
                var members = group.ToList();
                for (int i = 0; i < members.Count; i++)
                {
                    var queue = members[(_nextTurn + i) % members.Count];
                    if (queue.TryDequeue(out task))
                    {
                        _nextTurn++;
                        from = queue;
                        return true;
                    }
                }
            }
            task = null;
            return false;
        }

        protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
            => _onWorker && !taskWasPreviouslyQueued && TryExecuteTask(task);

        protected override IEnumerable<Task> GetScheduledTasks()
        {
            lock (_lock) return _ownQueue.Concat(_queues.SelectMany(q => q.Snapshot())).ToList();
        }

        /// <summary>
        /// Dispose here only sets the flag that QueueTask checks, whereas the library's Dispose
        /// also cancels its internal token; in this stub, tasks already queued and tasks given to
        /// the queues from ActivateNewQueue still run after Dispose.
        /// </summary>
        public void Dispose() => _disposed = true;

        internal object SyncRoot => _lock;

        private sealed class QueuedTaskSchedulerQueue : TaskScheduler
        {
            private readonly QueuedTaskScheduler _pool;
            private readonly LinkedList<Task> _tasks = new LinkedList<Task>();

            internal QueuedTaskSchedulerQueue(int priority, QueuedTaskScheduler pool)
            {
                Priority = priority;
                _pool = pool;
            }

            internal int Priority { get; }
            internal int Count => _tasks.Count;

            internal bool TryDequeue(out Task task)
            {
                if (_tasks.Count > 0) { task = _tasks.First.Value; _tasks.RemoveFirst(); return true; }
                task = null;
                return false;
            }

            internal IEnumerable<Task> Snapshot() => _tasks.ToArray();

            internal void Run(Task task) => TryExecuteTask(task);

            public override int MaximumConcurrencyLevel => _pool.MaximumConcurrencyLevel;

            protected override void QueueTask(Task task)
            {
                lock (_pool.SyncRoot) _tasks.AddLast(task);
                _pool.Notify();
            }

            // A worker waiting for a task still in this queue runs it itself (else all workers
            // could end up waiting for queued work).
            protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
            {
                if (!_onWorker) return false;
                if (taskWasPreviouslyQueued)
                {
                    lock (_pool.SyncRoot)
                    {
                        if (!_tasks.Remove(task)) return false;
                    }
                }
                return TryExecuteTask(task);
            }

            protected override IEnumerable<Task> GetScheduledTasks()
            {
                lock (_pool.SyncRoot) return _tasks.ToArray();
            }
        }
    }
}
