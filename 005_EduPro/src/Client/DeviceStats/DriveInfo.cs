/*
 * Adapts System.IO.DriveInfo to IDriveInfo so that drives can come through the factory interface.
 * Each property reads the wrapped drive live on every access.
 */
using System.IO;

namespace Client.DeviceStats
{
    public class DriveInfo : IDriveInfo
    {
        private readonly global::System.IO.DriveInfo _info;

        public DriveInfo(global::System.IO.DriveInfo info)
        {
            _info = info;
        }

        public DirectoryInfo RootDirectory => _info.RootDirectory;
        public bool IsReady => _info.IsReady;
        public long TotalSize => _info.TotalSize;
        public long TotalFreeSpace => _info.TotalFreeSpace;
    }
}
