using System;
using System.Collections.Generic;
using SharedDataModels;

namespace Data.Queries {
    public class CaptureQueryFilters {
        public IEnumerable<CaptureSeverity> Severity { get; set; }
        public IEnumerable<CaptureStatus> Status { get; set; }
        public IEnumerable<CaptureType> Type { get; set; }
        public IEnumerable<SharedDataModels.User> Users { get; set; }
        public IEnumerable<string> Policies { get; set; }
        public DateRange DateRange = new DateRange();
        public TimeSlice TimeSlice = new TimeSlice();
    }

    public class GetUserAccessibleCapturesCount : IQuery<IEnumerable<long>> {
        public CaptureQueryFilters Filters { get; }
        public IEnumerable<long> GroupIds { get; }
        public DateTime Anchor { get; }

        public GetUserAccessibleCapturesCount(IEnumerable<long> groupIds, DateTime anchor, CaptureQueryFilters filters) {
            GroupIds = groupIds;
            Anchor = anchor;
            Filters = filters;
        }

        public IEnumerable<long> Execute(ISession session) {
            var builder = new CapturesSqlBuilder(Anchor, Filters, GroupIds, 0);
            var capturesSql = builder.GetCaptureCountSql();
            var generatedSqlParams = builder.CreateParametersForSql();
            var result = session.Query<long>(capturesSql, generatedSqlParams);
            return result;
        }
    }
}
