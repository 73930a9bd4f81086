/*
 * Tracks the most recent drive capacity and free space reported per client id and derives the
 * percentage of space left. It exposes these both as device stats and as a low-space query. Only
 * DriveStats reports are recorded; any other stat is ignored. One lock guards the dictionary, and
 * results are copied into lists before the lock is released.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Reflection;
using GarneRo.Core.Extensions;
using GarneRo.Core.Stats;
using log4net;
using Newtonsoft.Json.Linq;

namespace Server.Services.Stats
{
    public class DeviceStorageDetails
    {
        public long FreeSpace { get; set; }
        public long Capacity { get; set; }
        // ReSharper disable once UnusedAutoPropertyAccessor.Global - let devices report their own information as it can be different.
        public double FreeSpacePercentageRemaining { get; set; }
    }


    public class DeviceStorageService : IDeviceStorageService, IDeviceStatsProvider, IDeviceStatsConsumer
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly Dictionary<int, DeviceStorageDetails> _details = new Dictionary<int, DeviceStorageDetails>();
        private readonly object _dictionaryLock = new object();


        public IEnumerable<int> GetDeviceIdsWithFreeSpaceLessThan(int thresholdAsPercentageLeft)
        {
            lock (_dictionaryLock)
            {
                // The threshold is inclusive: with threshold 10, a device at exactly 10.0 percent
                // is returned.
                return _details.Where(kv => kv.Value.FreeSpacePercentageRemaining <= thresholdAsPercentageLeft).Select(kv => kv.Key).ToList();
            }
        }

        public IEnumerable<string> AvailableColumns()
        {
            // Column names are taken from a blank DeviceStorageDetails.
            return new DeviceStorageDetails {}.ToColumns();
        }

        public IEnumerable<DeviceStats> GetStats(IEnumerable<int> clientIds, DateTime? startDate)
        {
            lock (_dictionaryLock)
            {
                // Requested ids with no stored report are simply absent from the result.
                return _details.Where(driveInfo => clientIds.Contains(driveInfo.Key))
                    .Select(driveInfo => new DeviceStats
                {
                    Id = driveInfo.Key,
                    Data = JObject.FromObject(driveInfo.Value)
                }).ToList();
            }
        }

        public void ReportDeviceStats(IClient client, IDeviceStat deviceStat)
        {
            if (deviceStat is DriveStats driveStats)
            {
                AddOrUpdateDriveStats(client.ID, driveStats.Capacity, driveStats.FreeSpace);
            }
        }

        private void AddOrUpdateDriveStats(int clientId, long capacity, long freeSpace)
        {
            lock (_dictionaryLock)
            {
                // Example: capacity 500 and free space 125 gives 100.0 / 500 * 125 = 25.0. A
                // capacity of 0 yields infinity, or NaN when free space is also 0, and such a
                // device never matches GetDeviceIdsWithFreeSpaceLessThan.
                _details[clientId] = new DeviceStorageDetails
                {
                    Capacity = capacity,
                    FreeSpace = freeSpace,
                    FreeSpacePercentageRemaining = 100.0 / capacity * freeSpace
                };
            }
        }
    }
}
