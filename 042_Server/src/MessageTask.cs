/*
 * Provides process-wide entry points that queue work on three separate schedulers: outbound client
 * messages, received client messages and file I/O. The thread count for each comes from
 * configuration, defaulting to 25, 25 and 10. A timer logs the send and received queue sizes once
 * a minute. The Run methods do not keep the Task they start, so callers cannot await or observe
 * it.
 */
using System;
using System.Timers;
using log4net;
using System.Threading.Tasks;
using GarneRo.Core.Messaging;

namespace Server
{
    public static class MessageTask
    {
        private static readonly TaskFactory ReceivedTaskFactory;
        private static readonly TaskFactory SendTaskFactory;
        private static readonly TaskFactory FileIOTaskFactory;
        private static readonly MessagingTaskScheduler ReceivedScheduler;
        private static readonly MessagingTaskScheduler SendScheduler;
        private static readonly Timer LogTimer;

        static MessageTask()
        {
            LogTimer = new Timer();

            var sendThreads = ConfigurationUtilities.ReadIntConfig("MaxThreads-SendClientMessages", 25);
            var receivedThreads = ConfigurationUtilities.ReadIntConfig("MaxThreads-ReceivedClientMessages", 25);
            var fileIOThreads = ConfigurationUtilities.ReadIntConfig("MaxThreads-FileIOTasks", 10);

            ReceivedScheduler = new MessagingTaskScheduler("ReceivedClient", receivedThreads);
            SendScheduler = new MessagingTaskScheduler("SendClient", sendThreads);

            SendTaskFactory = new TaskFactory(SendScheduler);
            ReceivedTaskFactory = new TaskFactory(ReceivedScheduler);
            FileIOTaskFactory = new TaskFactory(new MessagingTaskScheduler("FileIO", fileIOThreads));

            LogTimer.Interval = 60000;
            LogTimer.Elapsed += LogQueueLengths;
            LogTimer.Enabled = true;
        }

        private static void LogQueueLengths(object o, EventArgs e)
        {
            SendScheduler.LogQueueSize();
            ReceivedScheduler.LogQueueSize();
        }

        /// <summary>
        /// True when the send queue holds more pending tasks than the scheduler's maximum
        /// concurrency level.
        /// </summary>
        internal static bool IsPendingOutboundQueueOverloaded() =>
            (SendScheduler.GetMessageCount() > SendScheduler.MaximumConcurrencyLevel);

        public static void RunSend(Action method)
        {
            SendTaskFactory.StartNew(method);
        }

        public static int GetPendingMessageCount()
        {
            return ReceivedScheduler.GetMessageCount() + SendScheduler.GetMessageCount();
        }

        public static void RunReceived(Action method)
        {
            ReceivedTaskFactory.StartNew(method);
        }

        public static void RunFileIO(Action method)
        {
            FileIOTaskFactory.StartNew(method);
        }
    }
}
