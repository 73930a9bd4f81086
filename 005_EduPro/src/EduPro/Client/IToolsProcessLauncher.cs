/*
 * Starts and stops a tools Process by executable name and gives access to its main window handle.
 * The handle can be read at once, or waited for before a follow-on action runs.
 */
using System;
using System.Diagnostics;

namespace EduPro.Client
{
    public interface IToolsProcessLauncher
    {
        Process StartTools(string exe);
        void StopTools(Process process);

        IntPtr ReadMainWindowHandle(Process process);
        void WaitForMainWindowHandle(Process process, Action followOnAction);

    }
}
