using Newtonsoft.Json.Linq;

namespace ServerApp.Reporting
{
    public class UserToGroup
    {
        public int Id { get; set; }
        public string Username { get; set; }
        public int GroupId { get; set; }
        public const int UnallocatedIndex = 0;

        public UserToGroup(int id, string username, int groupId )
        {
            Id = id;
            Username = username;
            GroupId = groupId;
        }

        public static UserToGroup FromJson(JToken user)
        {
            return new UserToGroup((int)user["Id"],(string)user["Username"],(int)user["GroupId"]);
        }
    }
}
