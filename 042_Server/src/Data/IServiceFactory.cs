/*
 * Builds streamable data services over a given set of databases, with one factory method per data
 * kind. The kinds are screenshots, recordings, captures, windows, websites, applications, delete,
 * print and security logs, and the plain, filtered and concise filtered common-id-to-group
 * mappings. Each method takes the databases to read, such as those from IDatabaseProvider, and
 * returns services to stream from them.
 */
using System.Collections.Generic;
using Data;
using Data.Core.Services;

namespace Server.Data
{
    public interface IServiceFactory
    {
        IEnumerable<IStreamableService> ScreenShotServices(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> RecordingService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> CaptureService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> FilteredCommonIdToGroupService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> CommonIdToGroupService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> WindowService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> WebsiteService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> ApplicationService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> ConciseFilteredCommonIdToGroupService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> DeleteLogsService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> PrintLogsService(IEnumerable<IDatabase> dbs);
        IEnumerable<IStreamableService> SecurityLogsService(IEnumerable<IDatabase> dbs);
    }
}
