/*
 * A query object that builds and runs one aggregate SQL statement over a given table. The
 * statement returns the lowest key and the count of rows whose DateOfRecord is at or after a time,
 * optionally also at or above a starting key.
 */
using System;
using System.Collections.Generic;
using log4net;

namespace Data.Core.Services
{
    public class GetRangeForTimesNewerThan : IQuery<IEnumerable<IndexRange>>
    {
        private readonly DateTime _dateTime;
        
        private readonly string _tableName;
        
        private readonly long _indexToStartFrom;

        private readonly string _idFieldName;

        public GetRangeForTimesNewerThan(string idFieldName, DateTime dateTime, string tableName, long indexToStartFrom = -1)
        {
            _idFieldName = idFieldName;
            _dateTime = dateTime;
            _tableName = tableName;
            _indexToStartFrom = indexToStartFrom;
        }

        public IEnumerable<IndexRange> Execute(ISession session)
        {
            string whereBlock = $"WHERE DateOfRecord >= @DateOfRecord";

            // Any value above -1, zero included, adds the key bound; -1 leaves it out.
            if (_indexToStartFrom > -1)
            {
                whereBlock += $" AND {_idFieldName} >= @IndexToStartFrom";
            }

            const string selectBlock = "SELECT min({0}) AS Id, count(*) AS ItemCount FROM {1}";

            // For example, "CommonID", "PrintLogs" and 500 give SELECT min(CommonID) AS Id,
            // count(*) AS ItemCount FROM PrintLogs WHERE DateOfRecord >= @DateOfRecord AND
            // CommonID >= @IndexToStartFrom.
            var sql = $"{string.Format(selectBlock, _idFieldName, _tableName)} {whereBlock}";

            // Both parameters are always supplied, matching the @ placeholders by name. Without
            // GROUP BY the aggregate yields one row even when nothing matches, with a count of
            // zero.
            var result = session.Query<IndexRange>(sql, new { DateOfRecord = _dateTime, IndexToStartFrom = _indexToStartFrom });

            return result;
        }
    }
}
