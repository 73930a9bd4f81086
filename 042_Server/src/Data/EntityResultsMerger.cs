/*
 * Flattens several entity lists into one. Each item gets an action that a new TransformFactory
 * picks from its list's first item and the list's position. This runs lazily, again on every
 * enumeration.
 */
using System.Collections.Generic;
using System.Linq;
using Data;

namespace Server.Data
{
    public class EntityResultsMerger
    {
        public static IEnumerable<IEntity> Merge(IEnumerable<IEnumerable<IEntity>> entitiesToMerge)
        {
            return entitiesToMerge.SelectMany((items, index) =>
            {
                var actualItems = items.ToList();

                actualItems.ToList()
                    .ForEach(new TransformFactory().GetActionForEntityType(actualItems.FirstOrDefault(), index));

                return actualItems;
            });
        }
    }
}
