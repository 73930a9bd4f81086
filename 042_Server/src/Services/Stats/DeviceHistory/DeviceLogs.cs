/*
 * Response wrapper that serialises the logon intervals under the key userLogonTimes.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Server.Services.Stats.DeviceHistory
{
    public class DeviceLogs
    {
        [JsonProperty("userLogonTimes")]
        public IEnumerable<UserLogonTime> UserLogonTimes { get; set; }
    }
}
