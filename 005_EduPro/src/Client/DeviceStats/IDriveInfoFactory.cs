/*
 * Returns a sequence of IDriveInfo objects, the one call through which drives are listed.
 */
using System.Collections.Generic;

namespace Client.DeviceStats
{
    public interface IDriveInfoFactory
    {
        IEnumerable<IDriveInfo> GetDrives();
    }
}
