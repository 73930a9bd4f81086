/*
 * Reads every DeleteLogs row recorded at or after a given time, renaming columns to the DeleteLog
 * model's property names.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.DeleteLogs
{
    public class GetDeleteLogsAtOrAfterTime : IQuery<IEnumerable<DeleteLog>>
    {
        private readonly DateTime _time;

        public GetDeleteLogsAtOrAfterTime(DateTime time)
        {
            _time = time;
        }

        public IEnumerable<DeleteLog> Execute(ISession session)
        {
            // Hostname becomes Host and DateOfRecord becomes Time. The >= keeps rows stamped
            // exactly at _time, and there is no row limit.
            return session.Query<DeleteLog>(@"
                SELECT
                    ID AS Id,
                    Hostname AS Host,
                    User,
                    Path,
                    CommonID AS CommonId,
                    DateOfRecord AS Time
                FROM
                    DeleteLogs
                WHERE
                    DateOfRecord >= @DateOfRecord", new { DateOfRecord = _time });
        }
    }
}
