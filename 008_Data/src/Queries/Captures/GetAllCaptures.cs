/*
 * Reads every ViolationLogs row, with all its columns, into Capture objects, passing no
 * parameters. The whole table comes back at once.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Captures
{
    public class GetAllCaptures : IQuery<IEnumerable<Capture>>
    {
        public IEnumerable<Capture> Execute(ISession session)
        {
            var query =
                "SELECT " +
                    "* " +
                "FROM " +
                    "ViolationLogs";

            return session.Query<Capture>(query, null);
        }
    }
}
