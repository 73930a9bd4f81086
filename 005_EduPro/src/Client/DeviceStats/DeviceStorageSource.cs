/*
 * Reports the capacity and free space of the drive that holds the operating system, found through
 * the injected drive factory.
 */
using System;
using System.IO;
using System.Linq;
using GarneRo.Core.Stats;

namespace Client.DeviceStats
{
    public class DeviceStorageSource : IDeviceStatSource<DriveStats>
    {
        private readonly IDriveInfoFactory _driveInfoFactory;

        public DeviceStorageSource(IDriveInfoFactory driveInfoFactory)
        {
            _driveInfoFactory = driveInfoFactory;
        }

        public DriveStats GetStats()
        {
            // A system directory of C:\Windows\system32 gives C:\ here. When the system directory
            // is empty, the root "/" is used instead.
            var osDrive = Path.GetPathRoot(string.IsNullOrEmpty(Environment.SystemDirectory) ? "/" : Environment.SystemDirectory);
            var drive = _driveInfoFactory.GetDrives().FirstOrDefault(d => d.RootDirectory.Name == osDrive && d.IsReady);
            if (drive != null)
            {
                return new DriveStats
                {
                    Capacity = drive.TotalSize,
                    FreeSpace = drive.TotalFreeSpace
                };
            }

            // If no drive matches or the matching drive is not ready, a DriveStats with default
            // values is returned.
            return new DriveStats();
        }
    }
}
