using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using TaltetraCommon;
using log4net;

using Process = System.Diagnostics.Process;

namespace EduPro.Client
{
    public class ToolsProcessLauncher : IToolsProcessLauncher
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern int GetWindowText(IntPtr hWnd, StringBuilder strText, int maxCount);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        static extern int GetWindowTextLength(IntPtr hWnd);

        public Process StartTools(string exe)
        {
            try
            {
                // Reuse is tried first, so repeated calls for the same user return the running
                // instance instead of launching another.
                var existing = FindRunningProcessForUser(exe, FullUsername);
                if (existing != null)
                {
                    Log.InfoFormat("Use existing '{0}' process for user: '{1}'", exe, FullUsername);
                    return existing;
                }

                var process = StartProcessAsLoggedOnUser(exe);
                if (process != null)
                {
                    Log.InfoFormat("Started: '{0}' as logged on user",exe);
                    return process;
                }

                return HandleProcessStartFailure(exe);
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Failed to start '{0}':\n", exe), ex);
            }
            return null;
        }

        public void StopTools(Process process)
        {
            try
            {
                // CloseMainWindow only posts a close request to the window; Close and Dispose then
                // release this Process object without waiting for the program to exit.
                process.CloseMainWindow();
                process.Close();
                process.Dispose();
            }
            catch (Exception ex)
            {
                Log.Error("Error while stopping tools process:\n", ex);
            }
        }

        public IntPtr ReadMainWindowHandle(Process process)
        {
            return process.MainWindowHandle;
        }

        private static string GetWindowText(IntPtr hWnd)
        {
            var len = GetWindowTextLength(hWnd);

            if (len <= 0)
            {
                return string.Empty;
            }

            // One extra slot holds the terminating null: for the title "Tools" the length is 5, so
            // the buffer and maxCount are 6 and all five characters are copied.
            StringBuilder stringBuilder = new StringBuilder(len + 1);
            GetWindowText(hWnd, stringBuilder, stringBuilder.Capacity);

            return stringBuilder.ToString();
        }

        public void WaitForMainWindowHandle(Process process, Action followOnAction)
        {
            // When the window is already up, the action runs synchronously on the caller's thread;
            // otherwise it runs later on a thread-pool thread.
            if(IsToolsHandleAvailable(process))
            {
                followOnAction();
            }
            else
            {
                Task.Run(() => {
                    process.WaitForInputIdle();
                    // Process caches MainWindowHandle, so Refresh is needed before each recheck;
                    // the loop polls every 200 ms with no time limit.
                    while (!IsToolsHandleAvailable(process))
                    {
                        Thread.Sleep(TimeSpan.FromMilliseconds(200));
                        process.Refresh();
                    }
                    followOnAction();
                });
            }
        }

        private bool IsToolsHandleAvailable(Process process)
        {
            // Both a non-zero handle and the exact, case-sensitive title "Tools" are required
            // before the window counts as ready.
            return ReadMainWindowHandle(process) != IntPtr.Zero && GetWindowText(process.MainWindowHandle) == "Tools";
        }

        private Process FindRunningProcessForUser(string exe, string username)
        {
            // For "C:\Apps\Tools.exe" this yields "Tools", the name without extension that
            // GetProcessesByName matches on.
            var processName = Path.GetFileNameWithoutExtension(new FileInfo(exe).Name);
            var processes = Process.GetProcessesByName(processName);
            foreach (var process in processes)
            {
                var identity = process.WindowsIdentity();
                // Processes whose identity can't be read come back null and are skipped; the first
                // one owned by the given user wins, compared case-sensitively.
                if (identity != null && identity.Name == username)
                {
                    return process;
                }
            }

            return null;
        }

        private static string FullUsername
        {
            get 
            {
                return Environment.UserDomainName + "\\" + Environment.UserName;
            }
        }

        private static Process StartProcessAsLoggedOnUser(string exe)
        {
            var file = new FileInfo(exe);
            // The new process is placed in the same Windows session as this one.
            var id = Process.GetCurrentProcess().SessionId;

            var processInfo = new _PROCESS_INFORMATION();
            var result = clsCreateProcess.LaunchApplicationOnSessionAsLoggedInUser(id, file.FullName, "", ref processInfo);
            // The launcher's return value is not consulted; a zero process id counts as failure.
            // If the new process has already exited, GetProcessById throws and StartTools logs it
            // and returns null.
            return processInfo.dwProcessID == 0 ? null : Process.GetProcessById(processInfo.dwProcessID);
        }

        private static Process HandleProcessStartFailure(string exe)
        {
            Log.ErrorFormat("Failed to start '{0}' as logged in user", exe);
            return null;
        }
    }
}
