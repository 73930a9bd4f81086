/*
 * Runs a query string with an optional parameter object and returns a sequence of T.
 */
using System.Collections.Generic;

namespace Data
{
    public interface ISession
    {
        IEnumerable<T> Query<T>(string query, object param = null);
    }
}
