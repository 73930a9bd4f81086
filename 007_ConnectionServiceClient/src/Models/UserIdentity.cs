/*
 * Holds a user's email, read from the JSON "email" property and returned by ToString.
 */
using Newtonsoft.Json;

namespace ConnectionServiceClient.Models
{
	public class UserIdentity
	{
		[JsonProperty("email")]
		public string Email { get; set; }

		public override string ToString()
		{
			return Email;
		}
	}
}
