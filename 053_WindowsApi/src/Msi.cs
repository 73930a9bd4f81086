using System.Runtime.InteropServices;

namespace WindowsApi
{
    public static class Msi
    {
        [DllImport("msi.dll")]
        public static extern uint MsiCloseAllHandles();
    }
}
