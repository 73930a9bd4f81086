using System.Collections.Generic;

namespace Server.Services.Stats
{
    public interface IDeviceStorageService
    {
        IEnumerable<int> GetDeviceIdsWithFreeSpaceLessThan(int thresholdAsPercentageLeft);
    }
}
