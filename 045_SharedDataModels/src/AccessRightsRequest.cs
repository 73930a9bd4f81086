/*
 * Request body listing user names and group IDs, both lists left null when the JSON omits them.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace SharedDataModels
{
    public class AccessRightsRequest
    {
		[JsonProperty("users")]
		public List<string> Users { get; set; }

		[JsonProperty("groupIDs")]
		public List<string> GroupIDs { get; set; }
	}
}
