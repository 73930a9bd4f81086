/*
 * Contract for fetching DeleteLog entries at or after a given time.
 */
using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface IDeleteLogsService
    {
        IEnumerable<DeleteLog> GetDeleteLogsAtOrAfterTime(DateTime time);
    }
}
