/*
 * Serves two read-only device endpoints, and both consult the access-rights service before
 * touching device data. The device/info route filters the requested ids down to those the caller
 * may access. It then hands only those ids, with the requested columns, to the stats aggregator,
 * so forbidden ids drop out instead of failing the request. The device/user-history route checks
 * the date window first, then access, and only then asks the history provider for one device's
 * stats. DeviceInfo is the JSON envelope for the aggregated stats.
 */
using System;
using Server.Services;
using System.Linq;
using ConnectionServiceClient;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Server.Services.Stats;
using System.Reflection;
using Server.Services.Stats.DeviceHistory;

namespace Server.Controllers
{
    public class DeviceController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IAccessRightsService _accessRightsService;
        private readonly IDeviceStatsAggregator _deviceStatsAggregator;

        public DeviceController(IAccessRightsService accessRightsService, IDeviceStatsAggregator deviceStatsAggregator)
        {
            _accessRightsService = accessRightsService;
            _deviceStatsAggregator = deviceStatsAggregator;
        }

        [ConnectionServiceGet("device/info")]
        public ApiResponse GetDeviceInformation(RequestContext context, int[] deviceIds, string[] columns)
        {
            // Each id is turned into client details and checked on its own, and ids the caller
            // cannot access are dropped. A request where none are allowed still reaches the
            // aggregator with an empty list and is returned as Successful.
            var allowedDevices = deviceIds.Where(device => _accessRightsService.CanAccessClient(context, ClientDetails.IdToClientDetails(device))).ToList();

            Log.InfoFormat("GetDeviceInformation: Request from: {0} for devices: {1}, allowed devices: {2} requesting info: {3}",
                context.User, string.Join(", ", deviceIds), string.Join(", ", allowedDevices), string.Join(", ", columns));

            return ApiResponse.Successful(new DeviceInfo
            {
                DeviceStats = _deviceStatsAggregator.GetStats(allowedDevices, columns, null)
            }, "Success", "response.success");
        }
    }


    public class DeviceHistoryController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IAccessRightsService _accessRightsService;
        private readonly IDeviceHistoryProvider _provider;

        public DeviceHistoryController(IAccessRightsService accessRightsService, IDeviceHistoryProvider provider)
        {
            _accessRightsService = accessRightsService;
            _provider = provider;
        }

        [ConnectionServiceGet("device/user-history")]
        public ApiResponse GetDeviceUserHistory(RequestContext context, int deviceId, DateTime startDate, DateTime endDate)
        {
            // Dates are checked before access rights, so a bad window is reported as an invalid
            // request even for a device the caller cannot access.
            if (DatesAreInvalid(startDate, endDate))
            {
                return ApiResponse.Failure("Invalid request", "ed-pro.errors.common.invalid-request");
            }

            if (!_accessRightsService.CanAccessClient(context, ClientDetails.IdToClientDetails(deviceId)))
            {
                return ApiResponse.Failure("Not authorized", "ed-pro.errors.common.not-authorized");   
            }
            
            Log.InfoFormat("GetDeviceUserHistory: Request from: '{0}' for device: '{1}', from: '{2}', to '{3}'",
                context.User, deviceId, startDate, endDate);

            return ApiResponse.Successful(_provider.GetStats(deviceId, startDate, endDate), "Success", "response.success");   
        }

        private static bool DatesAreInvalid(DateTime startDate, DateTime endDate)
        {
            // The span test is strictly greater than, so a window of exactly 30 days is accepted
            // while 30 days and one second is rejected. An end before the start is rejected
            // whatever the span.
            return endDate.Subtract(startDate) > TimeSpan.FromDays(30) || endDate < startDate;
        }
    }
    
    public class DeviceInfo
    {
        public DeviceInfo()
        {
        }
        /// <summary>
        /// The aggregator's JSON array is sent as is under the deviceStats key.
        /// </summary>
        [JsonProperty("deviceStats")]
        public JArray DeviceStats { get; set; }
    }
}
