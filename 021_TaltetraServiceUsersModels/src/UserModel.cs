/*
 * User record whose public fields serialize under the lowercase-initial JSON names given by
 * JsonProperty.
 */
namespace Taltetra.Service.Users.Models
{
	using System.Collections.Generic;
	using Newtonsoft.Json;
    using Taltetra.Service.Common.Models;

	public class UserModel : ModelBase
	{
		[JsonProperty("userId")]
		public string UserId;

		[JsonProperty("organisationId")]
		public string OrganisationId;

		[JsonProperty("email")]
		public string Email;

		[JsonProperty("superuser")]
		public bool Superuser;

		[JsonProperty("creationTime")]
		public string CreationTime;

		/// <summary>
		/// Among this class's own fields, only Roles is marked Patchable.
		/// </summary>
		[Patchable]
		[JsonProperty("roles")]
		public List<string> Roles;
	}
}
