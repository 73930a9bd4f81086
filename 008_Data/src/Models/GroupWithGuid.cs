/*
 * Holds a group row with its name, its GroupType and a Guid kept as text.
 */
using Definitions;

namespace Data.Models
{
    public class GroupWithGuid : IEntity
    {
        public long Id { get; set; }
        public string Name { get; set; }
        public GroupType Type { get; set; }
        public string Guid { get; set; }
    }
}
