/*
 * Serves security log rows from the SecurityLogs table through the injected IDatabase, either all
 * rows at or after a time or in pages for streaming. The range methods return the lowest ID or
 * CommonID and the row count at or after a time. The paging methods fetch itemCount rows after an
 * index and cast them to the caller's entity type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using Data.Queries.SecurityLogs;
using log4net;

namespace Data.Core.Services
{
    public class SecurityLogsService : ISecurityLogsService, IStreamableService
    {
        private readonly IDatabase _database;

        /// <summary>
        /// Same value as the shared database's LastModified.
        /// </summary>
        public DateTime LastModified => _database.LastModified;

        public SecurityLogsService(IDatabase database)
        {
            _database = database;
        }


        public IEnumerable<SecurityLog> GetSecurityLogsAtOrAfterTime(DateTime time)
        {
            return _database.Query(new GetSecurityLogsAtOrAfterTime(time));
        }

        public IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return _database.Query(new GetNextSecurityLogsFromId(index, itemCount)).Cast<T>();
        }

        public IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime)
        {
            // Passing -1 omits the ID bound, and First takes the single aggregate row.
            return _database.Query(new GetRangeForTimesNewerThan("ID", dateTime, "SecurityLogs", -1)).First();
        }

        public IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return _database.Query(new GetNextSecurityLogsFromCommonID(index, itemCount)).Cast<T>();
        }

        public IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom)
        {
            return _database.Query(new GetRangeForTimesNewerThan("CommonID", dateTime, "SecurityLogs", indexToStartFrom)).First();
        }
    }
}
