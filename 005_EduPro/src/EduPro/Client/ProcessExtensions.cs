/*
 * Finds the Windows account that owns a process by opening its token for query and wrapping it in
 * a WindowsIdentity.
 */
using System;
using System.Security.Principal;
using WindowsApi;
using Process = System.Diagnostics.Process;

namespace EduPro.Client
{
    public static class ProcessExtensions
    {
        private static uint TOKEN_QUERY = 0x0008;

        public static WindowsIdentity WindowsIdentity(this Process process)
        {
            var hToken = IntPtr.Zero;
            WindowsIdentity result = null;
            // Any exception, such as being denied the process handle or its token, leaves result
            // null; the finally still closes a token that was opened.
            try
            {
                Advapi32.OpenProcessToken(process.Handle, TOKEN_QUERY, ref hToken);
                result = new WindowsIdentity(hToken);
            }
            catch (Exception)
            {
            }
            finally
            {
                if (hToken != IntPtr.Zero)
                {
                    Kernel32.CloseHandle(hToken);
                }
            }
            return result;
        }
    }
}
