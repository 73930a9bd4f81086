/*
 * Resolves duplicated entities that share a common id against the full entity list.
 */
using System.Collections.Generic;
using Data.Models;

namespace Server.Data
{
    public interface IDuplicateEntityResolver
    {
        IEnumerable<T> Resolve<T>(IEnumerable<T> duplicates, IEnumerable<T> fullList) where T : ICommonIdEntity;
    }
}
