/*
 * Sends a message to a session, either directly with a string reply or as a request that returns a
 * ClientPipeResponse.
 */
namespace EdPro.Client
{
    public interface IConsoleChannel
    {
        string SendDirect(string sessionId, string message);

        /// <summary>
        /// global:: makes Client mean the root namespace; otherwise the name would resolve to
        /// EdPro.Client, which encloses this file. The timeout defaults to 30 * 1000, that is
        /// 30000.
        /// </summary>
        global::Client.ClientPipeResponse SendRequest(string sessionId, string message, int timeout = 30 * 1000);
    }
}
