/*
 * Answers device statistics requests for three cases: devices low on free storage, devices offline
 * longer than N days, and devices unused for N days. Each case is served as a count or as
 * per-device stats for the requested columns. Every endpoint narrows the candidates to devices the
 * caller may see, logs the request and totals, and then counts the ids or hands them to the stats
 * aggregator.
 */
using ApplicationDataDLL;
using ConnectionServiceClient;
using GarneRo.Core;
using Server.Services;
using Server.Services.Stats;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;
using static Server.Controllers.Stats.ClientWithLogonTrailExtensions;

namespace Server.Controllers.Stats
{
    public class DeviceStatsController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        
        private readonly IDeviceStorageService _deviceStorageService;
        private readonly IAccessRightsService _accessRights;
        private readonly IDeviceStatsAggregator _deviceStatsAggregator;
        private readonly ITimeProvider _time;
        private readonly IClients _clients;
        private readonly IClientsWithLogonTrailProvider _clientsWithLogonTrailProvider;

        public DeviceStatsController(
            IDeviceStorageService deviceStorageService,
            IAccessRightsService accessRights,
            IDeviceStatsAggregator deviceStatsAggregator, 
            ITimeProvider time,
            IClients clients,
            IClientsWithLogonTrailProvider clientsWithLogonTrailProvider)
        {
            _deviceStorageService = deviceStorageService;
            _accessRights = accessRights;
            _deviceStatsAggregator = deviceStatsAggregator;
            _time = time;
            _clients = clients;
            _clientsWithLogonTrailProvider = clientsWithLogonTrailProvider;
        }
        
        /// <summary>
        /// Only authorisation is listed here, no feature permission; visibility is limited per
        /// device by the shared filtering below.
        /// </summary>
        [ConnectionServiceGet("stats/devices-below-storage-limit", RequiresAuthorization = true)]
        public ApiResponse GetDevicesUnderStorageThreshold(RequestContext context, int thresholdAsPercentageLeft, string[] columns)
        {
            Log.InfoFormat("GetDevicesUnderStorageThreshold: Request from: {0} for devices under threshold: {1}%",
                context.User, thresholdAsPercentageLeft);

            // The ids are already filtered for access and status, so the aggregator only builds
            // stats for visible devices.
            var devices = GetDeviceIdsUnderThreshold(context, thresholdAsPercentageLeft);
            
            var deviceInfo = new DeviceInfo
            {
                DeviceStats = _deviceStatsAggregator.GetStats(devices, columns)
            };
            
            return ApiResponse.Successful(deviceInfo, "Success");
        }

        [ConnectionServiceGet("stats/devices-below-storage-limit-count", RequiresAuthorization = true)]
        public ApiResponse GetCountOfDevicesUnderStorageThreshold(RequestContext context, int thresholdAsPercentageLeft)
        {
            Log.InfoFormat("GetCountOfDevicesUnderStorageThreshold: Request from: {0} for devices under threshold: {1}%",
                context.User, thresholdAsPercentageLeft);

            var devices = GetDeviceIdsUnderThreshold(context, thresholdAsPercentageLeft);
            
            // Counts the materialised list that the helper returns.
            return ApiResponse.Successful(new { Count = devices.Count() }, "Success");
        }

        private IEnumerable<int> GetDeviceIdsUnderThreshold(RequestContext context, int thresholdAsPercentageLeft)
        {
            // Materialised so the unfiltered total can be logged next to the visible count.
            var devices = _deviceStorageService.GetDeviceIdsWithFreeSpaceLessThan(thresholdAsPercentageLeft).ToList();

            var accessible = devices
                .Where(device => _accessRights.CanAccessClient(context, ClientDetails.IdToClientDetails(device)))
                .Where(id =>
                {
                    var client = _clients.GetClientById(id);
                    // Disabled clients are excluded, but ids with no known client are kept.
                    // Example: five devices below the threshold, four of them accessible, one of
                    // those disabled, gives a count of 3.
                    return client == null || client.Status != StatusType.STATUS_DISABLED;
                })
                .ToList();

            Log.InfoFormat(
                "GetDeviceIdsUnderThreshold: Request from: {0} for devices under threshold: {1}%: Total devices under: {2}, visible for user: {3}",
                context.User, 
                thresholdAsPercentageLeft,
                devices.Count, 
                accessible.Count);
            
            return accessible;
        }
        
        [ConnectionServiceGet("stats/devices-offline-longer-than-days-count", RequiresAuthorization = true)]
        public ApiResponse GetCountOfDevicesOfflineLongerThanDays(RequestContext context, int days)
        {
            Log.InfoFormat("GetCountOfDevicesOfflineLongerThanDays: Request from: {0} for devices offline longer than {1} days",
                context.User, days);
            
            // The cutoff is a point in time, not a day boundary. With days = 7 it is exactly seven
            // days before the time provider's current UTC time.
            var timespan = _time.UtcNow - TimeSpan.FromDays(days);
            // Count enumerates the filtered sequence once.
            var count = AccessibleDevicesOfflineLongerThanDays(context.User, timespan).Count();
            
            Log.InfoFormat("GetCountOfDevicesOfflineLongerThanDays: Request from: {0} for devices offline longer than {1} days: Total offline devices: {2}",
                context.User, days, count);
            
            return ApiResponse.Successful(new { Count = count }, "Success");
        }

        private IEnumerable<IClient> AccessibleDevicesOfflineLongerThanDays(string user, DateTime span)
        {
            // Starts from the user's accessible-client list rather than checking each device. A
            // device qualifies only if it last communicated at or before the cutoff and is offline
            // or of unknown status, so a connected device with an old timestamp is excluded.
            return _accessRights.GetUserAccessibleClients(user)
                .Where(c => c.LastCommunicatedAtUtc <= span &&
                    (c.Status == StatusType.STATUS_OFFLINE ||
                    c.Status == StatusType.STATUS_UNKNOWN));
        }

        [ConnectionServiceGet("stats/devices-offline-longer-than-days", RequiresAuthorization = true)]
        public ApiResponse GetDevicesOfflineLongerThanDays(RequestContext context, int days, string[] columns)
        {
            Log.InfoFormat("GetDevicesOfflineLongerThanDays: Request from: {0} for devices offline longer than {1} days",
                context.User, days);
            
            var timespan = _time.UtcNow - TimeSpan.FromDays(days);
            // The ids are materialised once, so the logged total and the aggregator work from the
            // same list.
            var devices = AccessibleDevicesOfflineLongerThanDays(context.User, timespan)
                .Select(c => c.ID)
                .ToList();
            
            Log.InfoFormat("GetDevicesOfflineLongerThanDays: Request from: {0} for devices offline longer than {1} days: Total offline devices: {2}",
                context.User, days, devices.Count);
            
            var deviceInfo = new DeviceInfo
            {
                DeviceStats = _deviceStatsAggregator.GetStats(devices, columns)
            };
            
            return ApiResponse.Successful(deviceInfo, "Success");
        }

        [ConnectionServiceGet("stats/unused-devices-count", RequiresAuthorization = true)]
        public ApiResponse GetCountOfUnusedDevices(RequestContext context, int days)
        {
            Log.InfoFormat("GetCountOfUnusedDevices: Request from: {0} for unused devices since {1} days",
                context.User, days);
            
            // Unused devices come from the logon-trail provider, not from communication times.
            var devices = GetUnusedClientIds(context.User, days).ToList();
            
            Log.InfoFormat("GetCountOfUnusedDevices: Request from: {0} for unused devices since {1} days: Total unused devices: {2}",
                context.User, days, devices.Count);
            
            return ApiResponse.Successful(new { Count = devices.Count }, "Success");
        }
        
        [ConnectionServiceGet("stats/unused-devices", RequiresAuthorization = true)]
        public ApiResponse GetUnusedDevices(RequestContext context, int days, string[] columns, int daysBackToLookForLastLogin)
        {
            Log.InfoFormat("GetUnusedDevices: Request from: {0} for unused devices since {1} days",
                context.User, days);
            
            var devices = GetUnusedClientIds(context.User, days).ToList();
            
            Log.InfoFormat("GetUnusedDevices: Request from: {0} for unused devices since {1} days: Total unused devices: {2}",
                context.User, days, devices.Count);

            // The start for last-login lookups is daysBackToLookForLastLogin days before the
            // system clock's current UTC time. It is independent of days.
            var clientFromDate = DateTime.UtcNow.Subtract(TimeSpan.FromDays(daysBackToLookForLastLogin));
            
            // Only this endpoint passes a start date to GetStats; the others call it without one.
            var deviceInfo = new DeviceInfo
            {
                DeviceStats = _deviceStatsAggregator.GetStats(devices, columns, clientFromDate)
            };
            
            return ApiResponse.Successful(deviceInfo, "Success");
        }

        private IEnumerable<int> GetUnusedClientIds(string user, int days)
        {
            // .Date truncates to midnight. With days = 7 at 15:30 UTC, the start is midnight seven
            // days earlier, so the window covers whole days.
            var startDate = (_time.UtcNow - TimeSpan.FromDays(days)).Date;
            
            // Clients are fetched for the user from startDate and filtered with
            // ClientNotInUseSince using the same date. The sequence is deferred, so both callers
            // materialise it with ToList.
            return _clientsWithLogonTrailProvider.GetClients(user, startDate)
                .Where(c => c.ClientNotInUseSince(startDate))
                .Select(c => c.ID);
        }
    }
}
