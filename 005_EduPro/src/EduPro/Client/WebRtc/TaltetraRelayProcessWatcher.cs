/*
 * Checks every 15 seconds for a running TaltetraRelay process and raises TaltetraRelayStopped once
 * none is left. The timer is created disabled and fires only once per arming. Each check that
 * finds the process re-arms it, so polling continues only while the process lives and stops after
 * the event fires.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Threading;
using log4net;

namespace EduPro.Client.WebRtc
{
    public class TaltetraRelayProcessWatcher
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly Timer _timer;

        public static readonly TimeSpan WatcherPeriod = TimeSpan.FromSeconds(15);

        public TaltetraRelayProcessWatcher()
        {
            _timer = new Timer(state => CheckProcessRunning("TaltetraRelay"), null, Timeout.Infinite, Timeout.Infinite);
        }

        public event Action TaltetraRelayStopped;

        public void Start()
        {
            Log.Info("Start");
            _timer.Change(WatcherPeriod, Timeout.InfiniteTimeSpan);
        }

        public void Restart()
        {
            _timer.Change(WatcherPeriod, Timeout.InfiniteTimeSpan);
        }

        public void Stop()
        {
            Log.Info("Stop");
            _timer.Change(-1, -1);
            var waitHandle = new ManualResetEvent(false);
            // Disposing with a wait handle lets Stop wait up to 10 seconds for a callback already
            // running; afterwards the timer can't be re-armed, so WebRtcBrowser.Close creates a
            // new watcher.
            _timer.Dispose(waitHandle);
            waitHandle.WaitOne(TimeSpan.FromSeconds(10));
        }

        public void CheckProcessRunning(string processname)
        {
            if (IsProcessRunning(processname))
            {
                Restart();
            }
            else
            {
                if (TaltetraRelayStopped != null) TaltetraRelayStopped();
            }
        }

        public static bool IsProcessRunning(string processname)
        {
            var procs = Process.GetProcessesByName(processname);
            return procs.Length != 0;
        }
    }
}
