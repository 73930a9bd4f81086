/*
 * Gives a client's last in-use time, counted from a start time.
 */
using System;

namespace Server.Controllers.Stats
{
    public interface IDeviceLastInUseProvider
    {
        DateTime GetLastInUseTime(DateTime start, int clientID);
    }
}
