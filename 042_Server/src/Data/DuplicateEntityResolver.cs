/*
 * Finds entities that share a common id, then lets the given resolver build the final list from
 * those duplicates and the full input.
 */
using System.Collections.Generic;
using Data;
using Data.Models;

namespace Server.Data
{
    public static class DuplicateEntityResolver
    {
        public static IEnumerable<T> Resolve<T> (IEnumerable<T> entities, IDuplicateEntityResolver resolver) where T : ICommonIdEntity
        {
            var duplicatesFound = DuplicateEntityFinder.FindDuplicates(entities);

            return resolver.Resolve(duplicatesFound, entities);
        }
    }
}
