/*
 * Reads at most a set number of ViolationLogs rows, with all columns, recorded at or after a given
 * time.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Captures
{
    public class GetInitialCapturesNewerThan : IQuery<IEnumerable<Capture>>
    {
        private readonly DateTime _oldestTime;
        private readonly int _maxRecords;

        public GetInitialCapturesNewerThan(DateTime oldestTime, int maxRecords)
        {
            _oldestTime = oldestTime;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Capture> Execute(ISession session)
        {
            // The trailing space inside each fragment keeps the joined SQL valid. LIMIT without
            // ORDER BY leaves the choice of rows to the database when more than _maxRecords match.
            var query =
                "SELECT " +
                    "* " +
                "FROM " +
                    "ViolationLogs " +
                "WHERE " +
                    "DateOfRecord >= @DateOfRecord " +
                "LIMIT " +
                    "@MaxRecords";
            var results =  session.Query<Capture>(query, new  { DateOfRecord = _oldestTime, MaxRecords = _maxRecords});

            return results;
        }
    }
}
