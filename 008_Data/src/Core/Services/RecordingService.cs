/*
 * Presents captures as Recordings: each read runs a capture query through the injected IDatabase
 * and passes the rows through ConvertCapturesToRecordings, which keeps only captures that have a
 * video location. For paging, a range call gives the IndexRange of capture rows newer than a time,
 * keyed by ID or by CommonID, and batch calls fetch itemCount captures after an index. The filter
 * runs after the query, so a batch can hold fewer items than were requested.
 */
using Data.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using Data.PseudoModels;
using Data.Queries.Captures;
using Capture = Data.Models.Capture;

namespace Data.Core.Services
{
    public class RecordingService : IRecordingService, IStreamableService
    {
        private readonly IDatabase _database;

        public DateTime LastModified => _database.LastModified;

        public RecordingService(IDatabase database)
        {

            _database = database;
        }

        /// <summary>
        /// A list of all recordings
        /// </summary>
        public IEnumerable<Recording> GetAllRecordings()
        {
            var query = new GetAllCaptures();
            return ConvertCapturesToRecordings(_database.Query(query));
        }

        public IEnumerable<Recording> GetRecordingsNewerThan(DateTime oldestRecording)
        {
            var query = new GetCapturesNewerThan(oldestRecording);
            return ConvertCapturesToRecordings(_database.Query(query));
        }

        public IEnumerable<T> GetInitialItemsNewerThan<T>(int itemCount, DateTime dateTime) where T : IEntity
        {
            var query = new GetInitialCapturesNewerThan(dateTime, itemCount);
            return ConvertCapturesToRecordings(_database.Query(query)).Cast<T>();
        }

        public IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            var query = new GetNextCapturesFromId(index, itemCount);
            return ConvertCapturesToRecordings(_database.Query(query)).Cast<T>();
        }

        private static IEnumerable<Recording> ConvertCapturesToRecordings(IEnumerable<Capture> captures)
        {
            // Example: a batch of 50 captures in which 12 have a null or empty VideoLocation
            // yields 38 recordings. Where and Select are lazy, so each enumeration builds new
            // Recording objects.
            return captures.Where(c => !string.IsNullOrEmpty(c.VideoLocation)).Select(c => new Recording(c.Id, c.VideoLocation, c.CommonId));
        }

        public IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime)
        {
            return _database.Query(new GetRangeForTimesNewerThan("ID", dateTime, "ViolationLogs", -1)).First();
        }

        public IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return ConvertCapturesToRecordings(_database.Query(new GetNextCapturesFromCommonId(index, itemCount))).Cast<T>();
        }

        public IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom)
        {
            // Unlike the ID range, which passes -1, this passes the caller's start index. First
            // throws InvalidOperationException if no range comes back.
            return _database.Query(new GetRangeForTimesNewerThan("CommonID", dateTime, "ViolationLogs", indexToStartFrom)).First();
        }
    }
}
