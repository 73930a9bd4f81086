/*
 * Settings for conditional monitoring: a fallback action plus a list of IP ranges held as start
 * and end strings.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace SharedDataModels.ConditionalMonitoring
{
	public enum FallbackAction
	{
		DoNotMonitor,
		Monitor,
		/// <summary>
		/// Enable is an alias with the same underlying value as Monitor, so either name parses to
		/// the same value.
		/// </summary>
		Enable = Monitor
	}

	public class IpRange
	{
		[JsonProperty("start")]
		public string Start;

		[JsonProperty("end")]
		public string End;
	}

	public class Settings
	{
		[JsonProperty("fallbackAction")]
		public FallbackAction FallbackAction;

		[JsonProperty("ipRanges")]
		public List<IpRange> IpRanges = new List<IpRange>();
	}
}
