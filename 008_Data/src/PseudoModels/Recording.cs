/*
 * Holds a recording's location and CommonId under an Id. Its only constructor needs all three
 * values, so no empty instance can be made.
 */
using Data.Models;

namespace Data.PseudoModels
{
    public class Recording : IEntity, ICommonIdEntity
    {
        public Recording(
            long id,
            string location,
            long commonId)
        {
            Id = id;
            Location = location;
            CommonId = commonId;
        }

        public long Id { get; set; }
        public string Location { get; set; }
        public long CommonId { get; set; }
    }
}
