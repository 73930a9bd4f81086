using System;
using System.Runtime.InteropServices;

namespace TaltetraCommon
{
    /// <summary>
    /// Checks the program at the other end of a named pipe with VerifyPeer.dll (signature, signer
    /// and certificate of its executable). Runs on Windows only: kernel32's pipe functions and the
    /// native VerifyPeer.dll that ships with the product.
    /// </summary>
    public static class clsVerifyPeer
    {
        public const int VP_RESULT_TRUST_OK = 0;
        public const int VP_RESULT_NOT_TRUSTED = 1;
        public const int VP_RESULT_ACCESS_DENIED = 2;
        public const int VP_RESULT_PIPE_INVALID = 3;

        private const uint PIPE_SERVER_END = 0x00000001;

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool GetNamedPipeInfo(IntPtr hNamedPipe, out uint lpFlags, IntPtr lpOutBufferSize,
            IntPtr lpInBufferSize, IntPtr lpMaxInstances);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool GetNamedPipeClientProcessId(IntPtr pipe, out uint clientProcessId);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool GetNamedPipeServerProcessId(IntPtr pipe, out uint serverProcessId);

        [DllImport("VerifyPeer.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
        private static extern uint VerifyPeer([In] uint dwPid);

        /// <summary>
        /// hPipe is a pipe handle of this process: on the server end the client process is
        /// checked, on the client end the server process. Returns VerifyPeer's result
        /// (VP_RESULT_*), or VP_RESULT_PIPE_INVALID when the handle is no pipe or the peer's
        /// process id cannot be had.
        /// </summary>
        public static int VerifyNamedPipePeer(int hPipe)
        {
            IntPtr handle = new IntPtr(hPipe);
            uint flags;
            if (!GetNamedPipeInfo(handle, out flags, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero))
            {
                return VP_RESULT_PIPE_INVALID;
            }

            uint peerProcessId;
            bool found = (flags & PIPE_SERVER_END) != 0
                ? GetNamedPipeClientProcessId(handle, out peerProcessId)
                : GetNamedPipeServerProcessId(handle, out peerProcessId);
            if (!found || peerProcessId == 0)
            {
                return VP_RESULT_PIPE_INVALID;
            }

            return (int)VerifyPeer(peerProcessId);
        }
    }
}
