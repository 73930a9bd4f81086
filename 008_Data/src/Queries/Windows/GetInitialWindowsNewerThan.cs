using Data.Models;
using System;
using System.Collections.Generic;

namespace Data.Queries.Windows {
    public class GetInitialWindowsNewerThan : IQuery<IEnumerable<Window>> {
        private readonly DateTime _oldestTime;
        private readonly int _maxRecords;

        public GetInitialWindowsNewerThan(DateTime oldestTime, int maxRecords) {
            _oldestTime = oldestTime;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Window> Execute(ISession session) {
            return session.Query<Window>(@"
                SELECT
                    Id,
                    Hostname AS Host,
                    User,
                    WindowCaption AS Caption,
                    Status,
                    CommonId,
                    DateOfRecord AS Time
                FROM
                    WindowLogs
                WHERE
                    DateOfRecord >= @DateOfRecord
                LIMIT @MaxRecords",
                new {
                    DateOfRecord = _oldestTime,
                    MaxRecords = _maxRecords
                });
        }
    }
}
