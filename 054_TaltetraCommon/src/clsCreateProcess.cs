using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using WindowsApi;

namespace TaltetraCommon
{
    [StructLayout(LayoutKind.Sequential)]
    public struct _PROCESS_INFORMATION
    {
        public IntPtr hProcess;
        public IntPtr hThread;
        public int dwProcessID;
        public int dwThreadID;
    }

    /// <summary>
    /// Terminal-services sessions of the running programs, and starting a program in a user's
    /// session from the service. LaunchApplicationOnSessionAsLoggedInUser calls wtsapi32,
    /// advapi32 and userenv and so runs on Windows only.
    /// </summary>
    public static class clsCreateProcess
    {
        private const string ClientApplicationName = "TaltetraClient";

        private const uint MAXIMUM_ALLOWED = 0x02000000;
        private const int SecurityImpersonation = 2;
        private const int TokenPrimary = 1;
        private const uint NORMAL_PRIORITY_CLASS = 0x00000020;
        private const uint CREATE_UNICODE_ENVIRONMENT = 0x00000400;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct STARTUPINFO
        {
            public int cb;
            public string lpReserved;
            public string lpDesktop;
            public string lpTitle;
            public int dwX;
            public int dwY;
            public int dwXSize;
            public int dwYSize;
            public int dwXCountChars;
            public int dwYCountChars;
            public int dwFillAttribute;
            public int dwFlags;
            public short wShowWindow;
            public short cbReserved2;
            public IntPtr lpReserved2;
            public IntPtr hStdInput;
            public IntPtr hStdOutput;
            public IntPtr hStdError;
        }

        [DllImport("wtsapi32.dll", SetLastError = true)]
        private static extern bool WTSQueryUserToken(uint sessionId, out IntPtr phToken);

        [DllImport("advapi32.dll", SetLastError = true)]
        private static extern bool DuplicateTokenEx(IntPtr hExistingToken, uint dwDesiredAccess, IntPtr lpTokenAttributes,
            int impersonationLevel, int tokenType, out IntPtr phNewToken);

        [DllImport("advapi32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern bool CreateProcessAsUser(IntPtr hToken, string lpApplicationName, StringBuilder lpCommandLine,
            IntPtr lpProcessAttributes, IntPtr lpThreadAttributes, bool bInheritHandles, uint dwCreationFlags,
            IntPtr lpEnvironment, string lpCurrentDirectory, ref STARTUPINFO lpStartupInfo,
            out _PROCESS_INFORMATION lpProcessInformation);

        [DllImport("userenv.dll", SetLastError = true)]
        private static extern bool CreateEnvironmentBlock(out IntPtr lpEnvironment, IntPtr hToken, bool bInherit);

        [DllImport("userenv.dll", SetLastError = true)]
        private static extern bool DestroyEnvironmentBlock(IntPtr lpEnvironment);

        /// <summary>
        /// The session this program runs in (the suffix of its per-session pipe names).
        /// </summary>
        public static int GetSessionIdOfApplication()
        {
            using (Process current = Process.GetCurrentProcess())
            {
                return current.SessionId;
            }
        }

        /// <summary>
        /// The sessions in which the client application runs, each once.
        /// </summary>
        public static List<int> GetAllSessionIDsOfClientApps()
        {
            return Process.GetProcessesByName(ClientApplicationName).Select(p => p.SessionId).Distinct().ToList();
        }

        /// <summary>
        /// Starts applicationPath with commandLine as the user logged on to sessionId, on that
        /// session's interactive desktop. True when the process was created; processInfo then
        /// holds its handles and ids.
        /// </summary>
        public static bool LaunchApplicationOnSessionAsLoggedInUser(int sessionId, string applicationPath, string commandLine,
            ref _PROCESS_INFORMATION processInfo)
        {
            IntPtr userToken = IntPtr.Zero;
            IntPtr primaryToken = IntPtr.Zero;
            IntPtr environment = IntPtr.Zero;
            try
            {
                if (!WTSQueryUserToken((uint)sessionId, out userToken))
                {
                    return false;
                }
                if (!DuplicateTokenEx(userToken, MAXIMUM_ALLOWED, IntPtr.Zero, SecurityImpersonation, TokenPrimary, out primaryToken))
                {
                    return false;
                }
                if (!CreateEnvironmentBlock(out environment, primaryToken, false))
                {
                    environment = IntPtr.Zero;
                }

                STARTUPINFO startupInfo = new STARTUPINFO();
                startupInfo.cb = Marshal.SizeOf(typeof(STARTUPINFO));
                startupInfo.lpDesktop = @"winsta0\default";

                StringBuilder fullCommandLine = new StringBuilder("\"" + applicationPath + "\"");
                if (!string.IsNullOrEmpty(commandLine))
                {
                    fullCommandLine.Append(" ").Append(commandLine);
                }

                return CreateProcessAsUser(primaryToken, applicationPath, fullCommandLine, IntPtr.Zero, IntPtr.Zero, false,
                    NORMAL_PRIORITY_CLASS | CREATE_UNICODE_ENVIRONMENT, environment, Path.GetDirectoryName(applicationPath),
                    ref startupInfo, out processInfo);
            }
            finally
            {
                if (environment != IntPtr.Zero)
                {
                    DestroyEnvironmentBlock(environment);
                }
                if (primaryToken != IntPtr.Zero)
                {
                    Kernel32.CloseHandle(primaryToken);
                }
                if (userToken != IntPtr.Zero)
                {
                    Kernel32.CloseHandle(userToken);
                }
            }
        }
    }
}
