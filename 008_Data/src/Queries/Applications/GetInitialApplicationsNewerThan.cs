/*
 * Reads at most a set number of ApplicationLogs rows recorded at or after a given time, renaming
 * columns to Application properties.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Applications
{
    public class GetInitialApplicationsNewerThan : IQuery<IEnumerable<Application>>
    {
        private readonly DateTime _oldestTime;
        private readonly int _maxRecords;

        public GetInitialApplicationsNewerThan(DateTime oldestTime, int maxRecords)
        {
            _oldestTime = oldestTime;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Application> Execute(ISession session)
        {
            // No ORDER BY goes with the LIMIT, so when more rows match than _maxRecords, the
            // database decides which ones come back. With _maxRecords at 0, no rows come back.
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
                    DateOfRecord >= @DateOfRecord
                LIMIT @MaxRecords", new { DateOfRecord = _oldestTime, MaxRecords = _maxRecords});
        }
    }
}
