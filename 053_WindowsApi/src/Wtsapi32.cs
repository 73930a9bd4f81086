using System;
using System.Runtime.InteropServices;

namespace WindowsApi
{
    public static class Wtsapi32
    {
        [DllImport("wtsapi32.dll")]
        public static extern void WTSFreeMemory(IntPtr pMemory);
    }
}
