/*
 * Contract with one method that returns all DatabaseProvider records as a sequence.
 */
using Data.Models;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface IDatabaseProvider
    {
        IEnumerable<DatabaseProvider> GetAllDatabases();
    }
}
