/*
 * Program entry point that ignores its command-line arguments and only calls
 * DPMSMonitor.UpdateDriver.
 */
using Taltetra;

namespace DPMSDriverInstaller
{
    class Program
    {
        static void Main(string[] args)
        {
            DPMSMonitor.UpdateDriver();
        }
    }
}
