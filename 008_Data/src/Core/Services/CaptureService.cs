/*
 * Reads capture rows from the ViolationLogs table and reshapes each into the PseudoModels Capture,
 * renaming fields and deriving media references. Every read path goes through ToCaptures, so the
 * mapping is defined once: all rows, rows newer than a time, or a page after an ID or CommonId.
 * The range methods count the matching rows and find their lowest key, for use in paging.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using Data.Queries.Captures;
using Capture = Data.PseudoModels.Capture;

namespace Data.Core.Services
{
    public class CaptureService : ICaptureService, IStreamableService
    {
        private readonly IDatabase _database;

        public DateTime LastModified => _database.LastModified;

        public CaptureService(IDatabase database)
        {
            _database = database;
        }

        public IEnumerable<Capture> GetAllCaptures()
        {
            var captures = _database.Query(new GetAllCaptures());

            return ToCaptures(captures);
        }

        public IEnumerable<Capture> GetCapturesNewerThan(DateTime dateTime)
        {
            var captures = _database.Query(new GetCapturesNewerThan(dateTime));

            return ToCaptures(captures);
        }

        public IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            // The mapping runs before Cast<T>, so T must be a type the mapped Capture converts to,
            // not the database model.
            return ToCaptures(_database.Query(new GetNextCapturesFromId(index, itemCount))).Cast<T>();
        }

        private static IEnumerable<Capture> ToCaptures(IEnumerable<Models.Capture> captures)
        {
            // Select is deferred, so the mapping runs on each enumeration and builds new objects
            // each time. Screenshot and Recording take the capture's own Id when the matching
            // location string is set, and null otherwise. For example, Id 42 with a video path and
            // an empty screenshot path gives Recording 42 and Screenshot null.
            return captures.Select(c => new Capture
            {
                Id = c.Id,
                Host = c.Hostname,
                User = c.User,
                Type = c.ViolationType,
                Screenshot = string.IsNullOrEmpty(c.ScreenshotLocation) ? (long?)null : c.Id,
                Recording = string.IsNullOrEmpty(c.VideoLocation) ? (long?)null : c.Id,
                ScreenshotLocation = c.ScreenshotLocation,
                RecordingLocation = c.VideoLocation,
                Severity = c.Severity,
                Notes = c.Notes,
                Status = c.ViolationStatus,
                Term = c.Trigger,
                Policy = c.PolicyName,
                Definition = c.Definition,
                CommonId = c.CommonId,
                Time = c.DateOfRecord
            });
        }

        public IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime)
        {
            // Passing -1 omits the key bound, and First takes the single aggregate row.
            return _database.Query(new GetRangeForTimesNewerThan("ID", dateTime, "ViolationLogs", -1)).First();
        }

        public IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity
        {
            return ToCaptures(_database.Query(new GetNextCapturesFromCommonId(index, itemCount))).Cast<T>();
        }

        public IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom)
        {
            // Passes indexToStartFrom through, so only CommonId values at or above it are counted
            // whenever it is 0 or more.
            return _database.Query(new GetRangeForTimesNewerThan("CommonId", dateTime, "ViolationLogs", indexToStartFrom)).First();
        }
    }
}
