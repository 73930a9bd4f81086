/*
 * Runs tasks in queue order on thread-pool threads, with at most a fixed number running at once.
 * QueueTask appends to a shared linked list. While fewer drain loops than the limit are active, it
 * also starts a pool work item that takes tasks until the list is empty. The list, the loop count
 * and the breach flag are all guarded by locking on the list. Warnings are logged when the backlog
 * passes the concurrency level and again when it drops back to it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using log4net;

namespace Server
{
    public class MessagingTaskScheduler : TaskScheduler
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly string _schedulerName;
        /// <summary>
        /// Thread-static, so it is true only on a thread currently running this scheduler's drain
        /// loop; inline execution is allowed only there.
        /// </summary>
        [ThreadStatic]
        private static bool _currentThreadIsProcessingItems;
        private readonly LinkedList<Task> _tasks = new LinkedList<Task>();
        /// <summary>
        /// Counts drain loops started and not yet finished. It rises in QueueTask and falls only
        /// when a loop finds the list empty.
        /// </summary>
        private int _delegatesQueuedOrRunning;
        private bool _reportedABreachOnLastCheck;
        /// <summary>
        /// Highest list length seen since LogQueueSize last reset it.
        /// </summary>
        private int _maximumQueueSize;

        public MessagingTaskScheduler(string schedulerName, int maxDegreeOfParallelism)
        {
            if (maxDegreeOfParallelism < 1)
            {
                throw new ArgumentOutOfRangeException("maxDegreeOfParallelism",
                    "Cannot have fewer than 1 thread processing messages");
            }
            _schedulerName = schedulerName;

            MaximumConcurrencyLevel = maxDegreeOfParallelism;

            Log.Info($"Created messaging task scheduler called {schedulerName} with max concurrency level of {MaximumConcurrencyLevel}");
        }

        public sealed override int MaximumConcurrencyLevel { get; }

        protected sealed override void QueueTask(Task task)
        {
            lock (_tasks)
            {
                _tasks.AddLast(task);
                // A loop is started only while below the limit; otherwise the task waits for an
                // active loop to reach it. With a limit of 4 and 4 loops active, a fifth task just
                // queues.
                if (_delegatesQueuedOrRunning < MaximumConcurrencyLevel)
                {
                    ++_delegatesQueuedOrRunning;
                    NotifyThreadPoolOfPendingWork();
                }
                else
                {
                    // The breach check runs only when no new loop was started.
                    CheckForThresholdBreach();
                }
                if (_tasks.Count() > _maximumQueueSize)
                {
                    _maximumQueueSize = _tasks.Count();
                }
            }
        }

        private bool PendingTasksAreAMultipleOfMaxAllowed()
        {
            // True at every multiple of ten times the limit. With a limit of 4 that means 40, 80,
            // 120 pending, so warnings come at most once per 40 queued tasks.
            return _tasks.Count%(MaximumConcurrencyLevel*10) == 0;
        }

        private void NotifyThreadPoolOfPendingWork()
        {
            ThreadPool.QueueUserWorkItem(_ =>
            {
                _currentThreadIsProcessingItems = true;
                try
                {
                    while (true)
                    {
                        Task item;
                        lock (_tasks)
                        {
                            // The loop count is decremented under the same lock as QueueTask's
                            // check. A task queued at this moment is therefore either taken by
                            // this loop or starts a new one.
                            if (_tasks.Count == 0)
                            {
                                --_delegatesQueuedOrRunning;
                                break;
                            }
                            item = _tasks.First.Value;
                            _tasks.RemoveFirst();

                            // Checked after each removal, so the recovery message is logged as
                            // soon as the list shrinks to the limit.
                            CheckForThresholdContainment();
                        }
                        // The task runs outside the lock, so other threads can queue and dequeue
                        // while it executes.
                        TryExecuteTask(item);
                    }
                }
                finally
                {
                    _currentThreadIsProcessingItems = false;
                }
            }, null);
        }

        protected sealed override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
        {
            // Inline execution is refused on threads that are not running a drain loop, so tasks
            // run only on this scheduler's workers.
            if (!_currentThreadIsProcessingItems)
            {
                return false;
            }
            if (taskWasPreviouslyQueued)
            {
                // A task still in the list is removed first, so a drain loop does not run it
                // again.
                TryDequeue(task);
            }
            return TryExecuteTask(task);
        }

        protected sealed override bool TryDequeue(Task task)
        {
            lock (_tasks)
            {
                var resut = _tasks.Remove(task);
                CheckForThresholdContainment();
                return resut;
            }
        }

        protected sealed override IEnumerable<Task> GetScheduledTasks()
        {
            var lockTaken = false;
            try
            {
                // Only tries the lock. If another thread holds it, NotSupportedException tells the
                // caller, such as a debugger, that the list cannot be read now.
                Monitor.TryEnter(_tasks, ref lockTaken);
                if (lockTaken)
                {
                    return _tasks.ToArray();
                }
                throw new NotSupportedException();
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(_tasks);
                }
            }
        }

        private void CheckForThresholdBreach()
        {
            // No warning while pending tasks are at or below the concurrency level.
            if (_tasks.Count <= MaximumConcurrencyLevel)
            {
                return;
            }
            if (!PendingTasksAreAMultipleOfMaxAllowed())
            {
                return;
            }
            // The flag lets CheckForThresholdContainment log one recovery message after a breach
            // warning.
            _reportedABreachOnLastCheck = true;
            Log.WarnFormat($"{_schedulerName}: Number of queued message tasks has exceeded the maximum concurrency level of {MaximumConcurrencyLevel}. There are {_tasks.Count} pending.");
        }

        private void CheckForThresholdContainment()
        {
            if (_tasks.Count > MaximumConcurrencyLevel)
            {
                return;
            }
            // Without an earlier breach warning, dropping to the limit logs nothing.
            if (!_reportedABreachOnLastCheck)
            {
                return;
            }
            _reportedABreachOnLastCheck = false;
            Log.WarnFormat($"{_schedulerName}: Number of queued message tasks has dropped below the maximum concurrency level of {MaximumConcurrencyLevel}. There are {_tasks.Count} pending.");
        }

        public int GetMessageCount()
        {
            return _tasks.Count;
        }

        public void LogQueueSize()
        {
            Log.WarnFormat($"{_schedulerName}: Maximum queue size this period was {_maximumQueueSize}. There are {_tasks.Count} pending.");
            // Resetting starts a new period, so each call reports the peak since the previous
            // call.
            _maximumQueueSize = 0;
        }
    }
}
