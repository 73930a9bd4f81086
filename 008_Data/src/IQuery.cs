/*
 * Produces a T from an ISession; because T is covariant, an IQuery<string> fits where an
 * IQuery<object> is expected.
 */
namespace Data
{
    public interface IQuery<out T>
    {
        T Execute(ISession session);
    }
}
