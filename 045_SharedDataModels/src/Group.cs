/*
 * Models for synchronising groups: a request carrying group definitions plus IDs of groups to
 * delete, with each group holding access users and typed members. Collection fields have no
 * initializer, so any omitted in the JSON stay null.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace SharedDataModels
{
    public class GroupSyncRequest
    {
		[JsonProperty("groups")]
		public IEnumerable<Group> Groups;

        [JsonProperty("groupIDsToDelete")]
        public IEnumerable<string> GroupIDsToDelete;
	}
	/// <summary>
	/// One group member, identified by a string and tagged with a filter type string.
	/// </summary>
	public class Member
	{
		[JsonProperty("identifier")]
		public string Identifier;
		[JsonProperty("filterType")]
		public string FilterType;
	}

	public class Group
	{
		[JsonProperty("id")]
		public string Id;
		[JsonProperty("name")]
		public string Name;
		[JsonProperty("usersWithAccess")]
		public IEnumerable<string> UsersWithAccess;
		[JsonProperty("members")]
		public IEnumerable<Member> Members;
		[JsonProperty("origin")]
		public string Origin;
		[JsonProperty("type")]
        public string Type;
	}
}
