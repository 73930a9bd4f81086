/*
 * Contract for index terms, compared through Equals and printed through ToString.
 */
namespace PolicyEngine
{
    public interface ITermString
    {
        string ToString();
        bool Equals(object obj);
    }
}
