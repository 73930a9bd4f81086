using System;
using System.Windows.Forms;

namespace utils
{
    [Flags]
    public enum LogLevel : uint
    {
        None = 0,
        Verbose = 1,
        Error = 2,
        Serialize = 4,
        Backend = 8,
        UI = 16,
        Comms = 32,
        FileTransfer = 64,
        Impersonate = 128,
    }
}
