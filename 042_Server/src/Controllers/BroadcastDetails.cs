/*
 * Holds a broadcast id and client ids, starting as an empty string and an empty array instead of
 * null.
 */
using System;

namespace Server.Controllers
{

    public class BroadcastDetails
    {
        public BroadcastDetails()
        {
            BroadcastId = "";
            ClientIds = Array.Empty<int>();
        }
        public string BroadcastId { get; set; }
        public int[] ClientIds { get; set; }
    }
}
