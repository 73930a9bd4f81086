/*
 * Holds a screenshot's location, hash bytes and CommonId under an Id, and can be built only
 * through the full constructor.
 */
using Data.Models;

namespace Data.PseudoModels
{
    public class Screenshot : IEntity, ICommonIdEntity
    {
        public Screenshot(
            long id,
            string location,
            byte[] hash,
            long commonId)
        {
            Id = id;
            Location = location;
            // Stores the caller's array reference, so later changes to that array show through
            // Hash.
            Hash = hash;
            CommonId = commonId;
        }

        public long Id { get; set; }
        public string Location { get; set; }
        public byte[] Hash { get; set; }
        public long CommonId { get; set; }
    }
}
