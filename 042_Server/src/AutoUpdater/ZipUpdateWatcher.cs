/*
 * Watches one file pattern in a folder and calls a callback with the changed file's full path only
 * once changes have stopped for three seconds. Watch stores the callback and starts the watcher;
 * it must be called before anything fires. Each Changed event, under a lock, cancels the pending
 * timer and starts a new one-shot timer. The timer's thread then logs the change and runs the
 * callback.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using log4net;

namespace Server.AutoUpdater
{
    public class ZipUpdateWatcher
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private Action<string> _myAction;
        private FileSystemWatcher _fileSystemWatcher;
        private readonly object _fileWatchLock = new object();
        /// <summary>
        /// -1 ms equals Timeout.Infinite. As a due time it stops a timer; as a period it makes the
        /// timer fire only once.
        /// </summary>
        private readonly TimeSpan _doNotTrigger = TimeSpan.FromMilliseconds(-1);
        private readonly TimeSpan _updateCoolDownPeriod = TimeSpan.FromSeconds(3);
        private Timer _timer;

        public void Watch(string path, string file, Action<string> myAction)
        {
            _myAction = myAction;

            _fileSystemWatcher = new FileSystemWatcher
            {
                Path = path,
                NotifyFilter = AllNotifyFilters(),
                Filter = file,
                EnableRaisingEvents = true
            };
            _fileSystemWatcher.Changed += OnChanged;
        }

        private void OnChanged(object sender, FileSystemEventArgs e)
        {
            FileInfo file;

            lock (_fileWatchLock)
            {
                file = new FileInfo(e.FullPath);

                // Changes at 0 s, 1 s and 2 s each reset the countdown, so the callback runs once,
                // at about 5 s.
                _timer?.Change(_doNotTrigger, _doNotTrigger);
                _timer = new Timer(o =>
                {
                    TriggerCallback(file);
                }, null, _updateCoolDownPeriod, _doNotTrigger);
            }
        }

        private void TriggerCallback(FileInfo file)
        {
            Log.InfoFormat("New zip file updated: {0}", file.FullName);
            // This runs on a timer thread outside the lock, so the callback must handle its own
            // thread safety.
            _myAction(file.FullName);
        }

        private static NotifyFilters AllNotifyFilters()
        {
            return
                NotifyFilters.FileName |
                NotifyFilters.DirectoryName |
                NotifyFilters.Attributes |
                NotifyFilters.Size |
                NotifyFilters.LastWrite |
                NotifyFilters.LastAccess |
                NotifyFilters.CreationTime |
                NotifyFilters.Security;
        }
    }
}
