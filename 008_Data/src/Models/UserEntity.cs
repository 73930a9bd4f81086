/*
 * Pairs a user name with an Id so it can serve as an IEntity.
 */
namespace Data.Models
{
    public class UserEntity : IEntity
    {
        public long Id { get; set; }
        public string User { get; set; }
    }
}
