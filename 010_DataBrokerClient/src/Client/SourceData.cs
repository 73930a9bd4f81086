/*
 * Holds a source name, a server id, and that source's JSON items together with an empty entry.
 */
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
	public class SourceData
	{
		public string Source { get; set; }
		public string ServerID { get; set; }
		public DataWithEmptyEntry<JObject> Data { get; set; }
	}
}
