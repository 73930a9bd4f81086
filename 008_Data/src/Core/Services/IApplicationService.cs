/*
 * Contract for fetching Application records at or after a given time.
 */
using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface IApplicationService
    {
        IEnumerable<Application> GetApplicationsAtOrAfterTime(DateTime time);
    }
}
