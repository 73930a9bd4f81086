using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Windows {
    public class GetWindowsAtOrAfterTime : IQuery<IEnumerable<Window>> {
        private readonly DateTime _time;

        public GetWindowsAtOrAfterTime(DateTime time) {
            _time = time;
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
                    DateOfRecord >= @DateOfRecord",
                new {
                    DateOfRecord = _time
                }
            );
        }
    }
}
