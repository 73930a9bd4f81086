/*
 * Reads all columns of ViolationLogs rows recorded at or after a given time into Capture objects.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Captures
{
    public class GetCapturesNewerThan : IQuery<IEnumerable<Capture>>
    {
        private readonly DateTime _oldestTime;

        public GetCapturesNewerThan(DateTime oldestTime)
        {
            _oldestTime = oldestTime;
        }

        public IEnumerable<Capture> Execute(ISession session)
        {
            // Uses >=, so a row exactly at _oldestTime is included. There is no limit, so the
            // result grows with the table.
            var query =
                "SELECT " +
                    "* " +
                "FROM " +
                    "ViolationLogs " +
                "WHERE " +
                    "DateOfRecord >= @DateOfRecord";

            var results =  session.Query<Capture>(query, new  { DateOfRecord = _oldestTime});
            return results;
        }
    }
}
