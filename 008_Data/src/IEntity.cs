/*
 * Base contract for stored items, with a settable long Id; the paging methods require their T to
 * implement it.
 */
namespace Data
{
    public interface IEntity
    {
        long Id { get; set; }
    }
}
