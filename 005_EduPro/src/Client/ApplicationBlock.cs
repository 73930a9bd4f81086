/*
 * Enforces an application allow-list inside the current Windows session by killing processes that
 * a caller-supplied predicate rejects. Enable(true) starts a WMI process-start watcher. Its events
 * are filtered to this session, the executable path is looked up through Win32_Process, and both
 * go to BlockApplicationIfRequired. Enable(false) stops and disposes the watcher.
 * RescanApplications applies the same check to processes already running in the session. The
 * watcher field is the only mutable state, and it is created or torn down only under
 * _startStopGuard.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Management;
using System.Reflection;
using log4net;

namespace Client
{
    public class ApplicationBlock
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Receives the process name and executable path and returns true to let the process live;
        /// the path is "" when it could not be found, so the predicate must cope with that.
        /// </summary>
        private readonly Func<string, string, bool> _isAllowedToAccessApp;
        /// <summary>
        /// Captured once at construction; only processes in this session are ever checked or
        /// killed.
        /// </summary>
        private readonly int _sessionId;
        private ManagementEventWatcher _processStartWatcher;
        private readonly object _startStopGuard = new object();

        public ApplicationBlock(Func<string, string, bool> isAllowedToAccessApp)  {
            _isAllowedToAccessApp = isAllowedToAccessApp;
            _sessionId = Process.GetCurrentProcess().SessionId;
        }

        private void WaitForProcesses()
        {
            Log.InfoFormat("New Process watcher in SID {0}", _sessionId);

            lock (_startStopGuard)
            {
                // The null check inside the lock makes starting idempotent: a second Enable(true)
                // keeps the running watcher instead of subscribing a duplicate handler.
                if(_processStartWatcher == null)
                {
                    _processStartWatcher = new ManagementEventWatcher(new WqlEventQuery("SELECT * FROM Win32_ProcessStartTrace"));
                    _processStartWatcher.EventArrived += NewProcessEventHandler;
                    _processStartWatcher.Start();

                    Log.InfoFormat("Process watcher started");
                }
            }
        }

        private void StopWaitingForProcesses()
        {
            Log.InfoFormat("Killing watcher in SID {0}", _sessionId);

            lock (_startStopGuard)
            {
                if (_processStartWatcher != null)
                {
                    _processStartWatcher.Stop();
                    _processStartWatcher.Dispose();
                    // Clearing the field lets a later Enable(true) build a fresh watcher.
                    _processStartWatcher = null;
                    Log.InfoFormat("Process watcher stopped");
                }
            }
        }

        private void NewProcessEventHandler(object sender, EventArrivedEventArgs e)
        {
            // WMI reports SessionID as a boxed uint, so the cast unboxes it; comparing it with the
            // int field promotes both sides to long.
            var processSessionId = (uint)e.NewEvent.Properties["SessionID"].Value;

            if (_sessionId == processSessionId)
            {
                Log.InfoFormat("New Process Event PID: {0}   {1}", e.NewEvent.Properties["ProcessID"].Value, e.NewEvent.Properties["ProcessName"].Value);

                var processName = e.NewEvent.Properties["ProcessName"].Value.ToString();
                var pid = (uint)e.NewEvent.Properties["ProcessID"].Value;
                BlockApplicationIfRequired(processName, pid);
            }
        }

        private void BlockApplicationIfRequired(string processName, uint processID)
        {
            // We need to block the process if we aren't expecting it.
            var processPath = GetProcessPath(processID, processName);
            
           if(!_isAllowedToAccessApp(processName, processPath))
            {
                Log.InfoFormat("Process to be killed PID: {0}   {1}   {2}", processID, processName, processPath);
                // If the process has already exited, GetProcessById throws ArgumentException
                // instead of returning.
                Process.GetProcessById((int)processID).Kill();
            }
        }

        private string GetProcessPath(uint processId, string name)
        {
            string result = null;
            try
            {
                // A PID matches at most one Win32_Process row, and only its ExecutablePath is
                // read.
                using (var searcher = new ManagementObjectSearcher("SELECT ExecutablePath FROM Win32_Process WHERE ProcessId = " + processId))
                using (var results = searcher.Get())
                {
                    if (results.Count > 0)
                    {
                        var path = results.Cast<ManagementObject>()
                            .Select(item => item["ExecutablePath"])
                            .FirstOrDefault();

                        result = path?.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any lookup failure is logged and swallowed, and the method then returns "", so
                // the check still runs on the name alone.
                Log.WarnFormat("Exception thrown getting process path for PID: {0}   Name: {1}   Exception:{2}", processId, name, ex);
            }

            // Null from either no row or a null ExecutablePath becomes "", so callers never
            // receive null.
            result = result ?? "";
            return result;
        }

        public void Enable(bool enabled)
        {
            Log.InfoFormat("Enable Blocks called with parameter: {0}", enabled.ToString());
            if (enabled)
                WaitForProcesses();
            else
                StopWaitingForProcesses();
        }

        public void RescanApplications()
        {
            Log.InfoFormat("Rescanning applications");
            var processes = Process.GetProcesses();
            foreach (var process in processes)
            {
                if (process.SessionId == _sessionId)
                    BlockApplicationIfRequired(process.ProcessName, (uint)process.Id);
            }

            // The logged count is the whole snapshot, including processes in other sessions that
            // were skipped.
            Log.InfoFormat("Finished rescanning applications. {0} applications scanned", processes.Length);
        }
    }
}
