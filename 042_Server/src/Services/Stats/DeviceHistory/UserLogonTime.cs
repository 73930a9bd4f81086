/*
 * One logon interval in UTC, serialised with lower-case keys. End stays null when no matching
 * log-off was found.
 */
using System;
using GarneRo.Core.Stats;
using Newtonsoft.Json;

namespace Server.Services.Stats.DeviceHistory
{
    public class UserLogonTime : IDeviceStat
    {
        [JsonProperty("username")]
        public string Username { get; set; }
        [JsonProperty("start")]
        public DateTime Start { get; set; }
        [JsonProperty("end")]
        public DateTime? End { get; set; }
    }
}
