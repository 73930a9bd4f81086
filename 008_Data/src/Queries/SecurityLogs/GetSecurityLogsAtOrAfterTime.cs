/*
 * Reads every SecurityLogs row recorded at or after a given time, mapped onto SecurityLog through
 * column aliases.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.SecurityLogs
{
    public class GetSecurityLogsAtOrAfterTime : IQuery<IEnumerable<SecurityLog>>
    {
        private readonly DateTime _time;

        public GetSecurityLogsAtOrAfterTime(DateTime time)
        {
            _time = time;
        }

        public IEnumerable<SecurityLog> Execute(ISession session)
        {
            // No limit applies, so a time earlier than all rows returns the whole table. The >=
            // includes a row stamped exactly at _time.
            return session.Query<SecurityLog>(@"
                SELECT
                    ID AS Id,
                    Hostname AS Host,
                    User,
                    Action,
                    ExtraInfo,
                    CommonID AS CommonId,
                    DateOfRecord AS Time
                FROM
                    SecurityLogs
                WHERE
                    DateOfRecord >= @DateOfRecord", new { DateOfRecord = _time });
        }
    }
}
