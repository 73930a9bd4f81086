/*
 * Lists the machine's drives, wrapping each System.IO.DriveInfo lazily as the sequence is
 * enumerated.
 */
using System.Collections.Generic;
using System.Linq;
using log4net;

namespace Client.DeviceStats
{
    public class DriveInfoFactory : IDriveInfoFactory
    {
        public IEnumerable<IDriveInfo> GetDrives()
        {
            return System.IO.DriveInfo.GetDrives().Select(d => new DriveInfo(d));
        }
    }
}
