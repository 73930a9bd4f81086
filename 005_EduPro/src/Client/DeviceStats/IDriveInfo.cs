/*
 * Puts a drive's root directory, readiness and total and free sizes behind an interface, using the
 * same property names as System.IO.DriveInfo.
 */
using System.IO;

namespace Client.DeviceStats
{
    public interface IDriveInfo
    {
        DirectoryInfo RootDirectory { get; }

        bool IsReady { get; }

        long TotalSize { get; }

        long TotalFreeSpace { get; }
    }
}
