/*
 * Reads every ApplicationLogs row recorded at or after a given time, renaming columns to the
 * Application model's property names.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Applications
{
    public class GetApplicationsAtOrAfterTime : IQuery<IEnumerable<Application>>
    {
        private readonly DateTime _time;

        public GetApplicationsAtOrAfterTime(DateTime time)
        {
            _time = time;
        }

        public IEnumerable<Application> Execute(ISession session)
        {
            // The comparison is >=, so a row stamped exactly at _time is included. There is no
            // limit, so a far-past time returns the whole table.
            return session.Query<Application>(@"
                SELECT
                    ID AS Id,
                    Hostname AS Host,
                    User,
                    Path,
                    CommonID AS CommonId,
                    DateOfRecord AS Time
                FROM
                    ApplicationLogs
                WHERE
                    DateOfRecord >= @DateOfRecord", new { DateOfRecord = _time });
        }
    }
}
