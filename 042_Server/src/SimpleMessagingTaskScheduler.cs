/*
 * A task scheduler that runs queued tasks in FIFO order on a fixed pool of background threads
 * started in the constructor. The threads share a linked-list queue, guarded by locking the list,
 * and a ManualResetEvent. QueueTask signals the event, and a worker resets it when it finds the
 * queue empty. A separate background thread warns every ten seconds while any tasks are pending.
 * Inline execution is always attempted, and listing scheduled tasks is not supported.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using log4net;

namespace Server
{
    public class SimpleMessagingTaskScheduler : TaskScheduler
    {
        private readonly string _schedulerName;
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly LinkedList<Task> _tasks = new LinkedList<Task>();
        private List<Thread> _threads = new List<Thread>();
        private int _threadCount;
        private ManualResetEvent workToDo = new ManualResetEvent(false);

        public SimpleMessagingTaskScheduler(string schedulerName, int maxDegreeOfParallelism)
        {
            if (maxDegreeOfParallelism < 1)
                throw new ArgumentOutOfRangeException("maxDegreeOfParallelism", "Cannot have fewer than 1 thread processing messages");
            _schedulerName = schedulerName;
            for (int i = 0; i < maxDegreeOfParallelism; i++)
            {
                var thread = new Thread(TaskHandlingThread);
                thread.IsBackground = true;
                thread.Start();
                _threads.Add(thread);
            }

            new Thread(LogThreadFunc) { IsBackground = true }.Start();
            _threadCount = maxDegreeOfParallelism;
        }

        protected sealed override void QueueTask(Task task)
        {
            lock (_tasks)
            {
                _tasks.AddLast(task);
            }
            // A reset happens only under the lock when the queue is empty, and a Set follows every
            // add, so a queued task is never left with the event unsignalled.
            workToDo.Set();
        }

        private void LogThreadFunc()
        {
            while (true)
            {
                var count = _tasks.Count;
                if (count > 0)
                {
                    Log.WarnFormat($"{_schedulerName}: Number of queued message tasks has exceeded the maximum concurrency level of {_threadCount}. There are {count} pending.");
                }

                Thread.Sleep(10 * 1000);
            }
        }

        /// <summary>
        /// The event wakes all waiting threads. Each one takes at most one task per pass, and those
        /// that find the queue empty reset the event and wait again. The threads are background
        /// threads, so they do not keep the process alive.
        /// </summary>
        private void TaskHandlingThread()
        {
            var runForever = true;
            while (runForever)
            {
                workToDo.WaitOne();
                Task next = null;

                lock (_tasks)
                {
                    if (_tasks.Count > 0)
                    {
                        next = _tasks.First.Value;
                        _tasks.RemoveFirst();
                    }
                    else
                        workToDo.Reset();
                }

                if (next != null)
                    TryExecuteTask(next);
            }
        }

        public int GetMessageCount()
        {
            return _tasks.Count;
        }

        protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
        {
            return TryExecuteTask(task);
        }

        protected override IEnumerable<Task> GetScheduledTasks()
        {
            throw new NotSupportedException();
        }
    }
}
