/*
 * Reads Window rows through the injected IDatabase, with each method handing one query object to
 * IDatabase.Query. Besides the at-or-after-time read, it supports paging: a range call gives the
 * IndexRange of rows newer than a time, keyed by ID or by CommonID. Batch calls then fetch
 * itemCount rows after a given ID or CommonID and cast them to T.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using Data.Queries.Windows;

namespace Data.Core.Services
{
    public class WindowService : IWindowService, IStreamableService
    {
        private readonly IDatabase _database;

        public DateTime LastModified => _database.LastModified;

        public WindowService(IDatabase database)
        {
            _database = database;
        }

        /// <summary>
        /// <param name="time"></param>
        /// </summary>
        /// <returns>A list of all Windows that occurred at or after a specified time</returns>
        public IEnumerable<Window> GetWindowsAtOrAfterTime(DateTime time)
        {
                return _database.Query(new GetWindowsAtOrAfterTime(time));
        }

        public IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return _database.Query(new GetNextWindowsFromId(index, itemCount)).Cast<T>();
        }

        public IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime)
        {
            // First throws InvalidOperationException if the range query returns no element. Here
            // -1 is the start index, where the CommonID version passes the caller's.
            return _database.Query(new GetRangeForTimesNewerThan("ID", dateTime, "WindowLogs", -1)).First();
        }

        public IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return _database.Query(new GetNextWindowsFromCommonID(index, itemCount)).Cast<T>();
        }

        public IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom)
        {
            return _database.Query(new GetRangeForTimesNewerThan("CommonID", dateTime, "WindowLogs", indexToStartFrom)).First();
        }
    }
}
