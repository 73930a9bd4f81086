/*
 * Pairs a UserModel with a string sequence, serialized under the JSON names userModel and
 * deltaFields.
 */
namespace Taltetra.Service.Users.Models
{
    using System.Collections.Generic;

    public class UserModelDelta
    {
		[Newtonsoft.Json.JsonProperty("userModel")]
		public UserModel UserModel { get; set; }

        [Newtonsoft.Json.JsonProperty("deltaFields")]
        public IEnumerable<string> DeltaFields { get; set; }
    }
}
