/*
 * Token string paired with an expiry held as a long.
 */
using Newtonsoft.Json;

namespace SharedDataModels
{
	public class TokenModel
	{
		[JsonProperty("token")]
		public string Token;

		[JsonProperty("expiry")]
		public long Expiry;
	}
}
