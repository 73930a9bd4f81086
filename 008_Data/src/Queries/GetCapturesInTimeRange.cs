using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Queries {
    public class GetCapturesInTimeRange : IQuery<IEnumerable<Capture>> {
        public DateTime Start { get; }
        public DateTime End { get; }

        public GetCapturesInTimeRange(DateTime start, DateTime end) {
            Start = start;
            End = end;
        }

        public IEnumerable<Capture> Execute(ISession session) {
            const string query =
                @"
                SELECT *
                FROM ViolationLogs
                WHERE DateOfRecord BETWEEN @Start AND @End";

            var parameters = new {
                Start = Start.ToString("yyyy-MM-dd HH:mm:ss"),
                End = End.ToString("yyyy-MM-dd HH:mm:ss")
            };

            return session.Query<Capture>(query, parameters);
        }
    }
}
