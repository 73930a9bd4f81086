/*
 * A handler that is given an IClientRequestPump and registers its own command handlers on it.
 */
namespace EduPro.Client
{
    public interface IClientRequestHandler
    {
        void AddHandlersTo(IClientRequestPump pump);
    }
}
