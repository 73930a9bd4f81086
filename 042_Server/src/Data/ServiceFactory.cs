/*
 * Maps each database in a set to a new service of one kind, giving the per-database services that
 * DataSources wraps in a stream. Every method is a lazy Select. Services are therefore created
 * only when the result is enumerated, anew on each enumeration, in the order of the given
 * databases.
 */
using System.Collections.Generic;
using System.Linq;
using Data;
using Data.Core.Services;

namespace Server.Data
{
    public class ServiceFactory : IServiceFactory
    {
        public IEnumerable<IStreamableService> ScreenShotServices(IEnumerable<IDatabase> dbs)
        {
            // An empty database set gives an empty service set, and no services are built.
            return dbs.Select(db => new ScreenshotService(db));
        }

        public IEnumerable<IStreamableService> RecordingService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new RecordingService(db));
        }
        
        public IEnumerable<IStreamableService> CaptureService(IEnumerable<IDatabase> dbs)
        {
            // Returned as plain IStreamableService, so callers that need capture-specific calls
            // such as GetAllCaptures must cast.
            return dbs.Select(db => new CaptureService(db));
        }

        public IEnumerable<IStreamableService> FilteredCommonIdToGroupService(IEnumerable<IDatabase> dbs)
        {
            // The filtered, concise filtered and unfiltered group-link services are separate
            // kinds. DataSources chooses between the concise filtered and unfiltered ones using
            // its captures-only flag.
            return dbs.Select(db => new FilteredCommonIdToGroupService(db));
        }

        public IEnumerable<IStreamableService> ConciseFilteredCommonIdToGroupService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new ConciseFilteredCommonIdToGroupService(db));
        }

        public IEnumerable<IStreamableService> CommonIdToGroupService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new CommonIdToGroupService(db));
        }

        public IEnumerable<IStreamableService> WindowService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new WindowService(db));
        }

        public IEnumerable<IStreamableService> WebsiteService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new WebsiteService(db));
        }

        public IEnumerable<IStreamableService> ApplicationService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new ApplicationService(db));
        }

        public IEnumerable<IStreamableService> DeleteLogsService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new DeleteLogsService(db));
        }

        public IEnumerable<IStreamableService> PrintLogsService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new PrintLogsService(db));
        }

        public IEnumerable<IStreamableService> SecurityLogsService(IEnumerable<IDatabase> dbs)
        {
            return dbs.Select(db => new SecurityLogsService(db));
        }
    }
}
