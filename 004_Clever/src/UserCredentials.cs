/*
 * Maps the district_username JSON property onto DistrictUsername.
 */
using Newtonsoft.Json;

namespace Clever
{
	public class UserCredentials
	{
		[JsonProperty("district_username")]
		public string DistrictUsername { get; set; }
	}
}
