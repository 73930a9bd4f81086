/*
 * Reads every WebsiteLogs row recorded at or after a given time into Website objects.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Websites
{
    public class GetWebsitesAtOrAfterTime : IQuery<IEnumerable<Website>>
    {
        private readonly DateTime _time;

        public GetWebsitesAtOrAfterTime(DateTime time)
        {
            _time = time;
        }

        public IEnumerable<Website> Execute(ISession session)
        {
            // Hostname and DateOfRecord are renamed to Host and Time. The >= keeps rows stamped
            // exactly at _time, and with no limit, a far-past time returns the whole table.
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
                WHERE
                    DateOfRecord >= @DateOfRecord", new {DateOfRecord = _time});
        }
    }
}
