using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;

namespace Taltetra
{
    /// <summary>
    /// Installs the DPMS monitor driver (DPMSMonitor.inf beside the program) on the Plug and Play monitors present,
    /// through the device installation API of Windows.
    /// </summary>
    public static class DPMSMonitor
    {
        private const string MonitorHardwareId = "*PNP09FF";
        private const string InfFileName = "DPMSMonitor.inf";
        private const uint INSTALLFLAG_FORCE = 0x00000001;
        private const int ERROR_NO_SUCH_DEVINST = unchecked((int)0xE000020B);

        [DllImport("newdev.dll", EntryPoint = "UpdateDriverForPlugAndPlayDevicesW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool UpdateDriverForPlugAndPlayDevices(IntPtr hwndParent, string hardwareId, string fullInfPath, uint installFlags, out bool rebootRequired);

        public static void UpdateDriver()
        {
            string infPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, InfFileName);
            if (!File.Exists(infPath))
            {
                Console.WriteLine("DPMS monitor driver not found: {0}", infPath);
                return;
            }

            bool rebootRequired;
            if (UpdateDriverForPlugAndPlayDevices(IntPtr.Zero, MonitorHardwareId, infPath, INSTALLFLAG_FORCE, out rebootRequired))
            {
                Console.WriteLine(rebootRequired ? "DPMS monitor driver updated, restart required" : "DPMS monitor driver updated");
                return;
            }

            int error = Marshal.GetLastWin32Error();
            Console.WriteLine(error == ERROR_NO_SUCH_DEVINST
                ? "No Plug and Play monitor found"
                : string.Format("DPMS monitor driver update failed: {0}", new Win32Exception(error).Message));
        }
    }
}
