/*
 * Event arguments carrying just one integer client id.
 */
using System;

namespace Server.Controllers
{
    public class AnnounceEventArgs : EventArgs
    {
        public int ClientId { get; set; }
    }
}
