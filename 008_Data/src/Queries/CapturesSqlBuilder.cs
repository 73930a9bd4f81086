using System;
using System.Collections.Generic;
using System.Linq;
using Data.Extensions;
using GarneRo.Core.Extensions;
using SharedDataModels;

namespace Data.Queries {

    public class CapturesSqlBuilder {
        private const string LineStart = @"
                ";

        private readonly CaptureQueryFilters _captureFilters;
        private readonly IEnumerable<long> _groupIds;
        private readonly DateTime _anchor;
        private readonly int _limit;

        public CapturesSqlBuilder(DateTime anchor, CaptureQueryFilters captureFilters, IEnumerable<long> groupIds, int limit = 0) {
            _anchor = anchor;
            _limit = limit;
            _captureFilters = captureFilters;
            _groupIds = groupIds;
        }

        public string GetCapturesSql() {
            var extraJoins = CreateCommonIdJoin();
            var whereClause = CreateWhereClauseFromFilters();
            var limitString = CreateLimitString();
            return $@"
                SELECT DISTINCT
                    ViolationLogs.ID,
                    ViolationLogs.DateOfRecord,
                    ViolationLogs.Hostname,
                    ViolationLogs.User,
                    ViolationLogs.ViolationType,
                    ViolationLogs.Reason,
                    ViolationLogs.ScreenshotLocation,
                    ViolationLogs.VideoLocation,
                    ViolationLogs.Severity,
                    ViolationLogs.Notes,
                    ViolationLogs.ViolationStatus,
                    ViolationLogs.Trigger,
                    ViolationLogs.PolicyName,
                    ViolationLogs.Definition,
                    ViolationLogs.ScreenshotHash,
                    ViolationLogs.CommonID
                FROM ViolationLogs{extraJoins}
                WHERE {whereClause}
                ORDER BY ViolationLogs.DateOfRecord DESC
                {limitString}";
        }

        public string GetCaptureCountSql() {
            var extraJoins = CreateCommonIdJoin();
            var whereClause = CreateWhereClauseFromFilters();
            return $@"
                SELECT
                    COUNT(DISTINCT(ViolationLogs.ID))
                FROM ViolationLogs{extraJoins}
                WHERE {whereClause}";
        }

        private string CreateCommonIdJoin() {
            return _groupIds.AddOnlyIfNotNullOrEmpty(@"
                LEFT JOIN GroupToCommonId
                ON ViolationLogs.CommonId = GroupToCommonId.CommonId");
        }

        private string CreateLimitString() {
            return _limit <= 0 ? "" : "LIMIT @limit";
        }

        private string CreateWhereClauseFromFilters() {
            var whereClause = "";
            if (!_groupIds.IsNullOrEmpty()) {
                whereClause += @"GroupId in @groups
                AND ";
            }
            whereClause += @"ViolationLogs.DateOfRecord < @anchor";
            whereClause += _captureFilters.Severity.AddOnlyIfNotNullOrEmpty(Line(@"ViolationLogs.Severity IN @severities"));
            whereClause += _captureFilters.Status.AddOnlyIfNotNullOrEmpty(Line(@"ViolationLogs.ViolationStatus IN @statuses"));
            whereClause += _captureFilters.Type.AddOnlyIfNotNullOrEmpty(Line(@"ViolationLogs.ViolationType IN @types"));
            whereClause += _captureFilters.Users.AddOnlyIfNotNullOrEmpty(Line(@"LOWER(ViolationLogs.User) IN @users"));
            whereClause += _captureFilters.Policies.AddOnlyIfNotNullOrEmpty(Line(@"ViolationLogs.PolicyName IN @policies"));
            if (_captureFilters.DateRange.From != null) {
                whereClause += Line(@"ViolationLogs.DateOfRecord >= @startDate");
            }
            if (_captureFilters.DateRange.To != null) {
                whereClause += Line(@"ViolationLogs.DateOfRecord <= @endDate");
            }
            if (!string.IsNullOrEmpty(_captureFilters.TimeSlice.From) && !string.IsNullOrEmpty(_captureFilters.TimeSlice.To)) {
                whereClause += Line(@"Time(ViolationLogs.DateOfRecord) BETWEEN @timeSliceFrom AND @timeSliceTo");
            }

            return whereClause;
        }

        private static string Line(string condition) {
            return LineStart + "AND " + condition;
        }

        public object CreateParametersForSql() {
            return new {
                anchor = _anchor,
                groups = _groupIds,
                limit = _limit,
                severities = _captureFilters.Severity,
                statuses = _captureFilters.Status,
                types = _captureFilters.Type,
                startDate = _captureFilters.DateRange.From,
                endDate = _captureFilters.DateRange.To,
                timeSliceFrom = _captureFilters.TimeSlice.From,
                timeSliceTo = _captureFilters.TimeSlice.To,
                users = _captureFilters.Users.Select(u => u.Name),
                policies = _captureFilters.Policies
            };
        }
    }
}
