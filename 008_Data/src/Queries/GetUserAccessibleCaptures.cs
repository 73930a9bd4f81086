using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Queries {
    public class GetUserAccessibleCaptures : IQuery<IEnumerable<Capture>> {
        public IEnumerable<long> GroupIds { get; }
        public DateTime Anchor { get; }
        public int Limit { get; }
        private CaptureQueryFilters Filters { get; }

        public GetUserAccessibleCaptures(IEnumerable<long> groupIds, DateTime anchor, CaptureQueryFilters filters, int limit = 0) {
            GroupIds = groupIds;
            Anchor = anchor;
            Limit = limit;
            Filters = filters;
        }

        public IEnumerable<Capture> Execute(ISession session) {
            var builder = new CapturesSqlBuilder(Anchor, Filters, GroupIds, Limit);
            var capturesSql = builder.GetCapturesSql();
            var generatedSqlParams = builder.CreateParametersForSql();
            var result = session.Query<Capture>(capturesSql, generatedSqlParams);
            return result;
        }
    }
}
