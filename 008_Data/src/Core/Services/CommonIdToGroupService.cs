/*
 * Reads CommonIdToGroup rows through the injected IDatabase, with each method handing one query
 * object to IDatabase.Query. For paging, a range call gives the IndexRange of rows newer than a
 * time, keyed by ID or by CommonID. Batch calls then fetch itemCount rows after a given ID or
 * CommonID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using Data.Queries.CommonIdToGroups;

namespace Data.Core.Services
{
    public class CommonIdToGroupService : ICommonIdToGroupService, IStreamableService
    {
       
        private readonly IDatabase _database;

        public DateTime LastModified => _database.LastModified;

        public CommonIdToGroupService(IDatabase database)
        {
         
            _database = database;
        }

        /// <returns>A list of all CommonIdToGroups</returns>
        public IEnumerable<CommonIdToGroup> GetAllCommonIdToGroups()
        {
            return _database.Query(new GetAllCommonIdToGroups());
        }

        public IEnumerable<CommonIdToGroup> GetCommonIdToGroupsNewerThan(DateTime dateTime)
        {
            return _database.Query(new GetCommonIdToGroupsNewerThan(dateTime));
        }

        public IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            // Cast<T> is deferred, so a T the rows cannot be cast to raises InvalidCastException
            // only when the batch is enumerated, not when this method returns.
            return _database.Query(new GetNextCommonIdToGroupFromIndex(index, itemCount)).Cast<T>();
        }

        public IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime)
        {
            // First throws InvalidOperationException if the range query yields no element. Here -1
            // is the start index, while the CommonID version passes the caller's index.
            return _database.Query(new GetRangeForTimesNewerThan("ID", dateTime, "GroupToCommonId", -1)).First();
        }


        public IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return _database.Query(new GetNextCommonIdToGroupFromCommonID(index, itemCount)).Cast<T>();
        }

        public IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom)
        {
            return _database.Query(new GetRangeForTimesNewerThan("CommonID", dateTime, "GroupToCommonId", indexToStartFrom)).First();
        }




    }

}
