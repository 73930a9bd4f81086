/*
 * Contract for fetching Website entries at or after a given time.
 */
using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface IWebsiteService
    {
        IEnumerable<Website> GetWebsitesAtOrAfterTime(DateTime time);
    }
}
