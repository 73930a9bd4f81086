using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Queries.Websites {
    public class GetInitialWebsitesNewerThan : IQuery<IEnumerable<Website>> {
        private readonly DateTime _oldestTime;
        private readonly int _maxRecords;

        public GetInitialWebsitesNewerThan(DateTime oldestTime, int maxRecords) {
            _oldestTime = oldestTime;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Website> Execute(ISession session) {
            return session.Query<Website>(@"
                SELECT
                    Id,
                    Hostname AS Host,
                    User,
                    URL,
                    CommonId,
                    DateOfRecord AS Time
                FROM
                    WebsiteLogs
                WHERE DateOfRecord >= @DateOfRecord
                LIMIT @MaxRecords",
                new {
                    DateOfRecord = _oldestTime,
                    MaxRecords = _maxRecords
                });
        }
    }
}
