using System.Collections.Generic;
using Web.Models;

namespace Web.Services
{
    public interface ILogsService
    {
        IEnumerable<Capture> GetLogs();
    }
}
