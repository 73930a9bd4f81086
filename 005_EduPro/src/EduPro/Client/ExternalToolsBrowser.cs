/*
 * Hosts an external tools executable's main window inside a given parent window. LoadToolsWindow
 * starts the process through the injected launcher, then reparents its main window, replaces its
 * style and sizes it to fill the parent; ResizeToolsWindow repeats only the sizing. The window
 * work runs inside the launcher's WaitForMainWindowHandle callback and goes through the injected
 * Windows API wrapper. UnloadToolsWindow and Dispose both stop the process and clear it, so a
 * later LoadToolsWindow starts a new one.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace EduPro.Client
{
    public class ExternalToolsBrowser: IDisposable
    {
        private const string TaltetraToolsExe = "TaltetraTools.exe";

        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private Process _toolsProcess;
        private readonly IToolsProcessLauncher _processLauncher;
        private readonly WindowsApi.IWindowsApi _windowsApi;

        public ExternalToolsBrowser(IToolsProcessLauncher processLauncher, WindowsApi.IWindowsApi windowsApi)
        {
            _windowsApi     = windowsApi;
            _processLauncher = processLauncher;
        }

        public void LoadToolsWindow(IntPtr parentWindowHandle, int parentWidth, int parentHeight)
        {
            Log.Info($"Start external tools process");
            // This does nothing if a process is already held, so repeated loads reuse that process
            // and only reparent and resize it.
            StartToolsProcess();
            // This branch is reached when the launcher returned null.
            if(_toolsProcess == null)
            {
                Log.Error($"LoadToolsWindow _toolsProcess == null");
                return;
            }
            SetToolsParentWindow(parentWindowHandle, parentWidth, parentHeight);
        }

        public void UnloadToolsWindow()
        {
            if (_toolsProcess != null)
            {
                Log.Info($"Stop external tools process");
                _processLauncher.StopTools(_toolsProcess);
                _toolsProcess = null;
            }
        }

        public void ResizeToolsWindow(int parentWidth, int parentHeight)
        {
            // Before a successful load, or after UnloadToolsWindow or Dispose, resizing only logs
            // an error.
            if (_toolsProcess == null)
            {
                Log.Error($"ResizeToolsWindow _toolsProcess == null");
                return;
            }
            _processLauncher.WaitForMainWindowHandle(_toolsProcess, () =>
            {
                MoveToolsWindowToFillParent(parentWidth, parentHeight);
            });
        }

        public void Dispose()
        {
            if (_toolsProcess != null)
            {
                _processLauncher.StopTools(_toolsProcess);
                _toolsProcess = null;
            }
        }

        private void StartToolsProcess()
        {
            if (_toolsProcess != null)
            {
                return;
            }

            _toolsProcess = _processLauncher.StartTools(TaltetraToolsExe);
        }

        private void SetToolsParentWindow(IntPtr parentWindowHandle, int parentWidth, int parentHeight)
        {
            // The tools handle logged here is read before the wait below.
            Log.InfoFormat("Setting tools parent window parentWindowHandle:{0} ToolMainWindowHandle:{1} parentWidth:{2} parentHeight:{3}",
                parentWindowHandle.ToString("X"), ToolMainWindowHandle.ToString("X"), parentWidth, parentHeight);

            // The steps run in order inside the launcher's callback: reparent first, then replace
            // the style, then move to (0,0) at the parent's size.
            _processLauncher.WaitForMainWindowHandle(_toolsProcess, () =>
            {
                ShowToolsWindowInParent(parentWindowHandle);
                RemoveToolsWindowBorders();
                MoveToolsWindowToFillParent(parentWidth, parentHeight);
            });
        }

        private void ShowToolsWindowInParent(IntPtr parentWindowHandle)
        {
            Log.InfoFormat("Show tools window in parent parentWindowHandle:{0} ToolMainWindowHandle:{1}",
                parentWindowHandle.ToString("X"), ToolMainWindowHandle.ToString("X"));
            _windowsApi.SetParent(ToolMainWindowHandle, parentWindowHandle);
        }

        private void MoveToolsWindowToFillParent(int parentWidth, int parentHeight)
        {
            Log.InfoFormat("Move tools window to fill parent parentWidth:{0} parentHeight:{1} ToolMainWindowHandle:{2}",
                parentWidth, parentHeight, ToolMainWindowHandle.ToString("X"));
            // After SetParent the coordinates are relative to the parent, so (0,0) with the
            // parent's width and height fills it.
            _windowsApi.MoveWindow(ToolMainWindowHandle, 0, 0, parentWidth, parentHeight, true);
        }

        private void RemoveToolsWindowBorders()
        {
            Log.InfoFormat("Remove tools window borders ToolMainWindowHandle:{0}", ToolMainWindowHandle.ToString("X"));
            // This replaces the whole window style with WS_VISIBLE alone, which drops the caption
            // and border styles.
            _windowsApi.SetWindowLong(ToolMainWindowHandle, WindowsApi.WindowsApi.GWL_STYLE, WindowsApi.WindowsApi.WS_VISIBLE);
        }

        /// <summary>
        /// The handle is read through the launcher on every use rather than cached.
        /// </summary>
        private IntPtr ToolMainWindowHandle => _processLauncher.ReadMainWindowHandle(_toolsProcess);
    }
}
