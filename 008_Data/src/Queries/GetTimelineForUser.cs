using Data.Models;
using System.Collections.Generic;
using System.Linq;

namespace Data.Queries {
    public class GetTimelineForUser : IQuery<IEnumerable<TimelineEntry>> {

        private readonly object _sqlParams;
        private readonly List<string> _queryStrings;

        private ITimelineSqlBuilder SqlBuilder { get; }

        public GetTimelineForUser(ITimelineSqlBuilder sqlBuilder, object sqlParams) {
            _sqlParams = sqlParams;
            SqlBuilder = sqlBuilder;
            _queryStrings = new List<string> {
                SqlBuilder.GetApplicationLogsSql(),
                SqlBuilder.GetDeleteLogsSql(),
                SqlBuilder.GetWebsiteLogsSql(),
                SqlBuilder.GetViolationLogsSql(),
                SqlBuilder.GetPrintLogsSql(),
                SqlBuilder.GetWindowLogsSql()
            };

        }

        public IEnumerable<TimelineEntry> Execute(ISession session) {
            var entities = new List<TimelineEntry>();
            foreach (var queryString in _queryStrings) {
                entities.AddRange(session.Query<TimelineEntry>(queryString, _sqlParams));
            }
            return entities.OrderBy(entry => entry.DateOfRecord);
        }
    }
}
