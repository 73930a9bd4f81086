/*
 * Gives each implementing entity a readable and writable string identifier.
 */
namespace Clever
{
    public interface IEntity
    {
        string Id { get; set; }
    }
}
