/*
 * Presents captures as Screenshots: each read runs a capture query through the injected IDatabase,
 * keeps only captures that have a screenshot location, and converts each ScreenshotHash string to
 * a byte array with HexStringConverter. Paging gets the IndexRange of capture rows newer than a
 * time, by ID or by CommonID, then fetches itemCount captures after an index. Because filtering
 * follows the query, a batch can hold fewer screenshots than were requested.
 */
using Data.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using Data.PseudoModels;
using Data.Queries.Captures;
using Utilities;
using Capture = Data.Models.Capture;

namespace Data.Core.Services
{
    public class ScreenshotService : IScreenshotService, IStreamableService
    {
        private readonly IDatabase _database;

        public DateTime LastModified => _database.LastModified;

        public ScreenshotService(IDatabase database)
        {
         
            _database = database;
        }

        /// <summary>
        /// A list of all screenshots
        /// </summary>
        public IEnumerable<Screenshot> GetAllScreenshots()
        {
            var query = new GetAllCaptures();
            return ConvertCapturesToScreenshots(_database.Query(query));
        }

        public IEnumerable<Screenshot> GetScreenshotsNewerThan(DateTime oldestScreenshot)
        {
            var query = new GetCapturesNewerThan(oldestScreenshot);
            return ConvertCapturesToScreenshots(_database.Query(query));
        }
        public IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            var query = new GetNextCapturesFromId(index, itemCount);
            // Cast<T> is deferred too, so a T that Screenshot cannot be cast to fails with
            // InvalidCastException on enumeration.
            return ConvertCapturesToScreenshots(_database.Query(query)).Cast<T>();
            
        }
        private static IEnumerable<Screenshot> ConvertCapturesToScreenshots(IEnumerable<Capture> captures)
        {
            // The hash conversion runs lazily inside Select, so any exception from
            // HexStringConverter surfaces during enumeration, not when a method here returns.
            return captures.Where(c => !string.IsNullOrEmpty(c.ScreenshotLocation)).Select(c => new Screenshot(c.Id, c.ScreenshotLocation, HexStringConverter.ToByteArray(c.ScreenshotHash), c.CommonId));
        }

        public IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime)
        {
            return _database.Query(new GetRangeForTimesNewerThan("ID", dateTime, "ViolationLogs", -1)).First();
        }

        public IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return ConvertCapturesToScreenshots(_database.Query(new GetNextCapturesFromCommonId(index, itemCount))).Cast<T>();
        }

        public IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom)
        {
            // Passes the caller's start index, where the ID range passes -1.
            return _database.Query(new GetRangeForTimesNewerThan("CommonID", dateTime, "ViolationLogs", indexToStartFrom)).First();
        }
    }
}
