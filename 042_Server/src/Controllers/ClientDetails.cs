using System.Collections.Generic;
using Newtonsoft.Json;

namespace Server.Controllers
{
    public struct ClientDetails
    {
        public static readonly IEqualityComparer<ClientDetails> IdComparer = new ClientDetailsIdComparer();

        [JsonProperty("id")]
        public int Id { get; set; }
        [JsonProperty("computer")]
        public string Computer { get; set; }
        [JsonProperty("user")]
        public string User { get; set; }

        public static ClientDetails IdToClientDetails(int id)
        {
            return new ClientDetails { Id = id };
        }

        private class ClientDetailsIdComparer : IEqualityComparer<ClientDetails>
        {
            public bool Equals(ClientDetails x, ClientDetails y) => x.Id == y.Id;

            public int GetHashCode(ClientDetails obj) => obj.Id.GetHashCode();
        }
    }
}
