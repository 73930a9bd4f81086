// Stands in for the models of the maker's cloud device SDK and device API (Taltetra.Device.Client.Models,
// Taltetra.Api.Device.Models): the permissions state of an organisation and a reply to a legacy request.
using System.Collections.Generic;
using Newtonsoft.Json;
using Taltetra.Service.Roles.Models;
using Taltetra.Service.Users.Models;

namespace Taltetra.Device.Client.Models
{
    public class PermissionsState
    {
        [JsonProperty("users")]
        public Dictionary<string, UserModel> Users { get; set; } = new Dictionary<string, UserModel>();

        [JsonProperty("roles")]
        public Dictionary<string, RoleModel> Roles { get; set; } = new Dictionary<string, RoleModel>();
    }
}

namespace Taltetra.Api.Device.Models
{
    public class LegacyResponseModel
    {
        [JsonProperty("replyUrl")]
        public string ReplyUrl { get; set; }

        [JsonProperty("response")]
        public string Response { get; set; }
    }
}
