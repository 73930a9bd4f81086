/*
 * Outcome of one client request: completion flag, request name and reply payload.
 */
using Newtonsoft.Json.Linq;

namespace Server.ClientRequests
{
    public class ClientResponse
    {
        public bool IsComplete;
        public string Request;
        public JObject Data;
    }
}
