/*
 * Answers capture queries spread over several databases for one user, limited to the databases of
 * groups that user can reach. Each public query narrows the user's groups by any group filter and
 * returns empty when every user filter names another server. It then runs either one query with an
 * empty id list for entire-network access, or one query per batch of group database ids, and
 * merges the results. Lists are de-duplicated, sorted newest first and capped, counts are summed,
 * and groupings are built in memory.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Data;
using Data.Extensions;
using Data.Models;
using Data.Queries;
using Data.Queries.Captures;
using GarneRo.Core;
using GarneRo.Core.Extensions;
using SharedDataModels;

namespace Server.Services
{
    public class CaptureAggregatorService : ICaptureAggregatorService
    {
        /// <summary>
        /// Batch size for group database ids in the list, count and grouping queries; the access
        /// checks use batches of 900 instead.
        /// </summary>
        private const int maxSqlVariables = 999;

        public CaptureAggregatorService(
            IDatabaseAggregator databases,
            IAccessRightsService access,
            global::Data.Core.Services.IGroupService groups,
            ITimeProvider time,
            IServerDetailsService details)
        {
            Databases = databases;
            Access = access;
            Groups = groups;
            Time = time;
            Details = details;
        }

        private IDatabaseAggregator Databases { get; }
        private IAccessRightsService Access { get; }
        private global::Data.Core.Services.IGroupService Groups { get; }
        private ITimeProvider Time { get; }

        /// <summary>
        /// Supplies the licence key that identifies this server when user filters are matched by
        /// origin.
        /// </summary>
        private IServerDetailsService Details { get; }

        public IEnumerable<DatabaseIndexed<Capture>> Captures(TimeSpan range)
        {
            return Databases.Query(new GetCapturesInTimeRange(Time.Now - range, Time.Now));
        }

        /// <summary>
        /// Returns at most limit captures, newest first. Example: limit 10 and 2,500 ids give three
        /// batches (999, 999, 502), each returning up to 10 rows; the up to 30 rows are
        /// de-duplicated by database and capture id, sorted by DateOfRecord and cut to 10.
        /// </summary>
        public IEnumerable<DatabaseIndexed<Capture>> Captures(string user, DateTime anchor, int limit,
            CaptureFilters filters)
        {
            var accessibleGroups = Access.GetAccessibleGroups(user).ToList();
            if (filters.Groups.Any())
            {
                // Only intersects with the filter, so a filter never adds groups the user lacks;
                // it can also drop the entire-network group and force the batched path.
                accessibleGroups = accessibleGroups.Where(g => filters.Groups.Contains(g.GroupNameAndType.GroupGUID)).ToList();
            }

            // Checked before any database query, so filters naming only foreign users cost no
            // query.
            if (TheUsersPresentDoNotRelateToThisServer(filters))
            {
                return new List<DatabaseIndexed<Capture>>();
            }

            if (HasAccessToEntireNetwork(accessibleGroups))
            {
                // Same de-duplicate, sort and cap steps as the batched path below, applied to the
                // single query's results.
                return GetUserAccessibleCapturesForEntireNetwork(anchor, filters, limit)
                    .GroupBy(capture => new {capture.DatabaseId, capture.Value.Id})
                    .Select(grouping => grouping.First())
                    .OrderByDescending(capture => capture.Value.DateOfRecord)
                    .Take(limit);
            }

            // create sql in SQL-limit size chunks
            return AccessibleGroupDatabaseIdsForUser(accessibleGroups).Chunk(maxSqlVariables)
                // query
                .SelectMany(ids => GetUserAccessibleCaptures(ids, anchor, filters, limit))
                // group by duplicates (across databases)
                .GroupBy(capture => new {capture.DatabaseId, capture.Value.Id})
                // take one
                .Select(grouping => grouping.First())
                // sort
                .OrderByDescending(capture => capture.Value.DateOfRecord)
                // limit
                .Take(limit);
        }

        /// <summary>
        /// Each batch query yields one count per database; all values are added as longs. Example:
        /// two batches each reporting 4 and 3 give 14.
        /// </summary>
        public long CaptureCount(string user, DateTime anchor, CaptureFilters filters)
        {
            var accessibleGroups = Access.GetAccessibleGroups(user).ToList();
            if (filters.Groups.Any())
            {
                accessibleGroups = accessibleGroups.Where(g => filters.Groups.Contains(g.GroupNameAndType.GroupGUID)).ToList();
            }
            if (TheUsersPresentDoNotRelateToThisServer(filters))
            {
                return 0;
            }

            if (HasAccessToEntireNetwork(accessibleGroups))
            {
                return GetUserAccessibleCaptureCountForEntireNetwork(anchor, filters)
                    .Select(c => c.Value)
                    .Sum();
            }
            // create sql in SQL-limit size chunks
            return AccessibleGroupDatabaseIdsForUser(accessibleGroups).Chunk(maxSqlVariables)
                // query
                .SelectMany(ids => GetUserAccessibleCapturesCount(ids, anchor, filters))
                // cannot group by as records across databases are not equal
                .Select(c => c.Value)
                .Sum();
        }

        /// <summary>
        /// Counts captures per distinct value of the chosen field, keyed by the value's ToString
        /// text, after fetching with the current time as anchor and a limit of 0.
        /// </summary>
        public IDictionary<string, long> GroupByFieldAndCount(string user, CaptureField field,
            CaptureFilters filters)
        {
            var accessibleGroups = Access.GetAccessibleGroups(user).ToList();
            if (filters.Groups.Any())
            {
                accessibleGroups = accessibleGroups.Where(g => filters.Groups.Contains(g.GroupNameAndType.GroupGUID)).ToList();
            }
            if (TheUsersPresentDoNotRelateToThisServer(filters))
            {
                return new Dictionary<string, long>();
            }
            var captures = HasAccessToEntireNetwork(accessibleGroups) ?
                GetGroupedUserAccessibleCaptures(new List<long>(), filters) :
                AccessibleGroupDatabaseIdsForUser(accessibleGroups).Chunk(maxSqlVariables)
                .SelectMany(ids => GetGroupedUserAccessibleCaptures(ids, filters));

            return PerformGroupByFieldAndCount(field, captures);
        }

        /// <summary>
        /// ToDictionary throws if two group keys produce the same string.
        /// </summary>
        private static IDictionary<string, long> PerformGroupByFieldAndCount(CaptureField field,
            IEnumerable<DatabaseIndexed<Capture>> captures)
        {
            return PerformGroupByField(field, captures)
                .Select(group => new {key = group.Key, count = (long) group.Count()})
                .ToDictionary(kvp => kvp.key.ToString(), kvp => kvp.count);
        }

        /// <summary>
        /// Like GroupByFieldAndCount, but each field value maps to counts per period of
        /// DateOfRecord. Example: two captures with one field value on different days of one month
        /// give two Day buckets of 1, or one Month bucket of 2.
        /// </summary>
        public IDictionary<string, IDictionary<string, long>> GroupByFieldWithGranularityAndCount(string user,
            CaptureField field,
            CaptureFilters filters,
            CaptureGroupingGranularity granularity)
        {
            var accessibleGroups = Access.GetAccessibleGroups(user).ToList();
            if (filters.Groups.Any())
            {
                accessibleGroups = accessibleGroups.Where(g => filters.Groups.Contains(g.GroupNameAndType.GroupGUID)).ToList();
            }

            if (TheUsersPresentDoNotRelateToThisServer(filters))
            {
                return new Dictionary<string, IDictionary<string, long>>();
            }

            var captures = HasAccessToEntireNetwork(accessibleGroups) ?
                GetGroupedUserAccessibleCaptures(new List<long>(), filters) :
                AccessibleGroupDatabaseIdsForUser(accessibleGroups).Chunk(maxSqlVariables)
                .SelectMany(ids => GetGroupedUserAccessibleCaptures(ids, filters));

            return PerformGroupByField(field, captures)
                .Select(grouping => new {grouping.Key, dates = GroupByGranularity(grouping, granularity)})
                .ToDictionary(kvp => kvp.Key.ToString(), kvp => kvp.dates);
        }

        /// <summary>
        /// A granularity missing from this table throws KeyNotFoundException; month names follow
        /// the current culture because no culture is passed.
        /// </summary>
        private static IDictionary<string, long> GroupByGranularity(IEnumerable<Capture> captures,
            CaptureGroupingGranularity granularity)
        {
            var formatStrings = new Dictionary<CaptureGroupingGranularity, string>
            {
                {CaptureGroupingGranularity.Day, "dd-MMM-yyyy"},
                {CaptureGroupingGranularity.Month, "MMM-yyyy"},
                {CaptureGroupingGranularity.Year, "yyyy"}
            };
            var formatString = formatStrings[granularity];
            return captures.GroupBy(c => c.DateOfRecord.ToString(formatString))
                .Select(group => new KeyValuePair<string, long>(group.Key, group.Count())).ToDictionary(kvp => kvp.Key,
                    kvp => kvp.Value);
        }

        private static IEnumerable<IGrouping<object, Capture>> PerformGroupByField(CaptureField field,
            IEnumerable<DatabaseIndexed<Capture>> captures)
        {
            // Distinct relies on DatabaseIndexed equality; the database tag is dropped before
            // grouping by the value GetValue returns for the field's enum name.
            return captures.Distinct().Select(di => di.Value).GroupBy(c => c.GetValue(field.ToString()));
        }

        private bool TheUsersPresentDoNotRelateToThisServer(CaptureFilters filters)
        {
            // True only when user filters exist and none comes from this server. Example: users
            // from two other servers give true; adding one local user gives false, and
            // BuildQueryFilters then keeps just that user. Empty Users gives false.
            return filters.Users.Any() && filters.Users.All(u => u.Origin.Server != Details.LicenseKey());
        }

        private static bool HasAccessToEntireNetwork(IEnumerable<clsGroup> accessibleGroups)
        {
            return accessibleGroups.Any(g => g.GroupNameAndType.GroupGUID == "ENTIRENETWORK");
        }

        private IEnumerable<DatabaseIndexed<Capture>> GetUserAccessibleCapturesForEntireNetwork(DateTime anchor,
            CaptureFilters filters, int limit)
        {
            // if client has access to Entire network
            // don't filter
            return Databases.Query(
                new GetUserAccessibleCaptures(new List<long>(), anchor, BuildQueryFilters(filters), limit));
        }

        private IEnumerable<DatabaseIndexed<long>> GetUserAccessibleCaptureCountForEntireNetwork(DateTime anchor,
            CaptureFilters filters)
        {
            // if client has access to Entire network
            // don't filter
            return Databases.Query(
                new GetUserAccessibleCapturesCount(new List<long>(), anchor, BuildQueryFilters(filters)));
        }

        /// <summary>
        /// Orders entries outward from the range midpoint. Example: start 00:00, end 10:00 gives
        /// midTime 05:00; entries at 02:00 and 04:00 become 04:00, 02:00, and entries at 05:00 and
        /// 07:00 become 05:00, 07:00, before Interlace merges them and Take caps at maxEvents.
        /// </summary>
        public IEnumerable<TimelineEntry> Timeline(string username,
            DateTime startDate,
            DateTime endDate, int maxEvents)
        {
            var timeline = Databases.Query(new GetTimelineForUser(new TimelineSqlBuilder(),
                new {startDate, endDate, username}));
            var entries = timeline.Select(indexedEntry => indexedEntry.Value).ToList();
            // Tick division rounds down; an entry exactly at midTime falls into the second half.
            var midTime = startDate + new TimeSpan((endDate - startDate).Ticks / 2);
            // first half is earliest-timeline-entries-first; sort latest-first
            var firstHalf = entries.Where(e => e.DateOfRecord < midTime)
                .OrderByDescending(e => e.DateOfRecord).ToList();
            // second half is done the other way round; sort earliest-first
            var secondHalf = entries.Except(firstHalf)
                .OrderBy(e => e.DateOfRecord)
                .ToList();

            return firstHalf.Interlace(secondHalf).Take(maxEvents).ToList();
        }

        private IEnumerable<DatabaseIndexed<Capture>> GetUserAccessibleCaptures(IEnumerable<long> ids,
            DateTime anchor, CaptureFilters filters, int limit)
        {
            var queryFilters = BuildQueryFilters(filters);
            return Databases.Query(new GetUserAccessibleCaptures(ids, anchor, queryFilters, limit));
        }

        private IEnumerable<DatabaseIndexed<long>> GetUserAccessibleCapturesCount(IEnumerable<long> ids,
            DateTime anchor, CaptureFilters filters)
        {
            var queryFilters = BuildQueryFilters(filters);
            return Databases.Query(new GetUserAccessibleCapturesCount(ids, anchor, queryFilters));
        }

        private IEnumerable<DatabaseIndexed<Capture>> GetGroupedUserAccessibleCaptures(IEnumerable<long> groups,
            CaptureFilters filters)
        {
            var queryFilters = BuildQueryFilters(filters);
            // Passes the current time as anchor and 0 as limit; their meaning is left to the
            // query.
            return Databases.Query(new GetUserAccessibleCaptures(groups, Time.Now, queryFilters, 0));
        }

        private CaptureQueryFilters BuildQueryFilters(CaptureFilters filters)
        {
            // Group filters are not copied because they already shaped the id list; Users keeps
            // only those whose origin matches this licence key.
            return new CaptureQueryFilters
            {
                Severity = filters.Severity,
                Status = filters.Status,
                Type = filters.Type,
                DateRange = filters.DateRange,
                TimeSlice = filters.TimeSlice,
                Users = filters.Users.Where(u => u.Origin.Server == Details.LicenseKey()),
                Policies = filters.Policies
            };
        }

        public DatabaseIndexed<Capture> Capture(string user, long databaseId, long captureId)
        {
            // Runs before the read, so a refused user gets CaptureNotFoundException and no capture
            // data is fetched.
            CheckUserHasAccessToCapture(user, databaseId, captureId);
            return Databases.Query(databaseId, new GetCaptureForId(captureId)).ToDatabaseIndexed(databaseId);
        }

        public DatabaseIndexed<Capture> CreateCapture(DatabaseIndexed<CaptureContent> capture)
        {
            return Databases.Query(capture.DatabaseId, new CreateCapture(capture.Value)).ToDatabaseIndexed(capture.DatabaseId);
        }

        public bool UpdateCapture(CaptureWithOrigin capture)
        {
            // A missing origin database yields false; other exceptions propagate.
            return TryQuery(() => Databases.Query(capture.Origin.DatabaseId, new UpdateCapture(capture)), exception => false);
        }

        public bool HasAccessToCapture(string user, long databaseId, long captureId)
        {
            var accessibleGroups = AccessibleGroupDatabaseIdsForUser(Access.GetAccessibleGroups(user));
            // Any stops at the first batch granting access; a user with no group databases gets
            // false without a query.
            return TryQuery(() => accessibleGroups.Chunk(900)
                .Select(g => HasAccessToCaptureQuery(databaseId, captureId, g)).Any(access => access),
                exception => false);
        }

        /// <summary>
        /// Only DatabaseNotFoundException is caught, and the handler's return value replaces the
        /// query result.
        /// </summary>
        public T TryQuery<T>(Func<T> queryFunc,
            Func<DatabaseNotFoundException, T> exceptionHandler)
        {
            try
            {
                return queryFunc();
            }
            catch (DatabaseNotFoundException exception)
            {
                return exceptionHandler(exception);
            }
        }

        /// <summary>
        /// A missing database and denied access both become CaptureNotFoundException; All over zero
        /// batches is true, so a user without group databases is refused.
        /// </summary>
        private void CheckUserHasAccessToCapture(string user, long databaseId, long captureId)
        {
            var accessibleGroups = AccessibleGroupDatabaseIdsForUser(Access.GetAccessibleGroups(user));
            try
            {
                if (accessibleGroups.Chunk(900)
                    .Select(g => HasAccessToCaptureQuery(databaseId, captureId, g)).All(access => !access))
                {
                    throw new CaptureNotFoundException();
                }
            }
            catch (DatabaseNotFoundException)
            {
                throw new CaptureNotFoundException();
            }
        }

        private bool HasAccessToCaptureQuery(long databaseId, long captureId,
            IEnumerable<long> accessibleGroups)
        {
            return Databases.Query(databaseId, new HasAccessToCapture(captureId, accessibleGroups));
        }

        private IEnumerable<long> AccessibleGroupDatabaseIdsForUser(IEnumerable<clsGroup> accessibleGroups)
        {
            return FilterNonAccessibleGroups(Groups.GetAllGroupsWithGuids(), accessibleGroups);
        }

        // Unlike Terminals, captures are not tied to groups, instead they refer to the machine-name to identify client
        // if you have access to a Group over a client, you will be able to view that client's capture
        private static IEnumerable<long> FilterNonAccessibleGroups(IEnumerable<GroupWithGuid> groups,
            IEnumerable<clsGroup> accessibleGroups)
        {
            // Inner join on GUID returns each matching group's database id; a GUID repeated in
            // accessibleGroups yields its id more than once.
            return groups.Join(accessibleGroups, group => group.Guid, accessibleGroup => accessibleGroup.GroupNameAndType.GroupGUID,
                (group, accessibleGroup) => group.Id);
        }
    }
}
