/*
 * Contract for models that carry a settable long CommonId.
 */
namespace Data.Models
{
    public interface ICommonIdEntity
    {
        long CommonId { get; set; }
    }
}
