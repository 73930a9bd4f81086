/*
 * Runs MessageBatchProcessor.Process on a dedicated thread about every 50 ms until stopped. Start
 * and Stop check whether the thread is alive to ignore repeated calls. Stop signals the shared
 * event, waits up to five seconds, then aborts the thread.
 */
using System;
using System.Reflection;
using System.Threading;
using log4net;

namespace Client
{
    public class MessageBatchThread
    {
        private readonly MessageBatchProcessor _processor;
        private readonly Thread _processorThread;
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private volatile ManualResetEvent _stopEvent = new ManualResetEvent(false);

        public MessageBatchThread(MessageBatchProcessor processor)
        {
            _processor = processor;
            _processorThread = new Thread(Process);
        }

        private void Process()
        {
            Log.Info("MessageBatchThread - Starting");
            try
            {
                // WaitOne serves as both the sleep and the stop check: it returns false after 50
                // ms without a signal, so the loop runs again, and true as soon as Stop sets the
                // event.
                while (!_stopEvent.WaitOne(TimeSpan.FromMilliseconds(50)))
                {
                    try
                    {
                        // UTC is passed so the processor's period comparison is unaffected by
                        // local clock shifts such as daylight saving.
                        _processor.Process(DateTime.UtcNow);
                    }
                    catch (Exception ex)
                    {
                        // Caught per iteration, so one failing batch is logged and polling carries
                        // on.
                        Log.Error("MessageBatchThread - Exception while processing messaging batch thread", ex);
                    }
                }
            }
            finally 
            {
                Log.Info("MessageBatchThread - Finishing");
            }
        }

        public void Start()
        {
            // A Thread can be started only once; after it finishes, IsAlive is false but calling
            // Start again throws ThreadStateException.
            if (_processorThread.IsAlive)
            {
                Log.Warn("MessageBatchThread - Attempted to start an already started thread");
                return;
            }
            _processorThread.Start();
        }

        public void Stop()
        {
            if (!_processorThread.IsAlive)
            {
                Log.Warn("MessageBatchThread - Attempted to stop an already stopped thread");
                return;
            }
            Log.Info("MessageBatchThread - Attempting to stop");
            _stopEvent.Set();
            if (!_processorThread.Join(TimeSpan.FromSeconds(5)))
            {
                _processorThread.Abort();
            }
        }
    }
}
