/*
 * Serves application log rows from the ApplicationLogs table through the injected IDatabase,
 * either all rows at or after a time or in pages for streaming. The range methods report the
 * lowest ID or CommonID and the row count at or after a time. The paging methods fetch itemCount
 * rows after an index and cast them to the caller's entity type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using Data.Queries.Applications;

namespace Data.Core.Services
{
    public class ApplicationService : IApplicationService, IStreamableService
    {
        private readonly IDatabase _database;

        /// <summary>
        /// Reads the shared database's LastModified, so every service built over the same IDatabase
        /// reports the same value.
        /// </summary>
        public DateTime LastModified => _database.LastModified;

        public ApplicationService(IDatabase database)
        {
            _database = database;
        }

        public IEnumerable<Application> GetApplicationsAtOrAfterTime(DateTime time)
        {
            return _database.Query(new GetApplicationsAtOrAfterTime(time));
        }

        public IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            // Cast<T> converts each row only as the result is enumerated, so a T that Application
            // cannot become fails then, not here.
            return _database.Query(new GetNextApplicationsFromId(index, itemCount)).Cast<T>();
        }

        public IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime)
        {
            // Passing -1 leaves out the ID bound, and the aggregate query yields a single row,
            // which First takes.
            return _database.Query(new GetRangeForTimesNewerThan("ID", dateTime, "ApplicationLogs", -1)).First();
        }

        public IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return _database.Query(new GetNextApplicationsFromCommonID(index, itemCount)).Cast<T>();
        }

        public IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom)
        {
            return _database.Query(new GetRangeForTimesNewerThan("CommonID", dateTime, "ApplicationLogs", indexToStartFrom)).First();
        }
    }
}
