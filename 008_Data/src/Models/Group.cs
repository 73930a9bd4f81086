/*
 * A named group with a GroupType, keyed by Id.
 */
using Definitions;

namespace Data.Models
{
    public class Group : IEntity
    {
        public long Id { get; set; }

        public string Name { get; set; }

        public GroupType Type { get; set; }
    }
}
