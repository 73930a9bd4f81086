/*
 * Contract for fetching Window entries at or after a given time.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Core.Services
{
    public interface IWindowService
    {
        IEnumerable<Window> GetWindowsAtOrAfterTime(DateTime time);
    }
}
