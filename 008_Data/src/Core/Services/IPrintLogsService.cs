/*
 * Contract for fetching PrintLog entries at or after a given time.
 */
using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface IPrintLogsService
    {
        IEnumerable<PrintLog> GetPrintLogsAtOrAfterTime(DateTime time);
    }
}
