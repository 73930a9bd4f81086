/*
 * Contract for fetching SecurityLog entries at or after a given time.
 */
using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface ISecurityLogsService
    {
        IEnumerable<SecurityLog> GetSecurityLogsAtOrAfterTime(DateTime time);
    }
}
