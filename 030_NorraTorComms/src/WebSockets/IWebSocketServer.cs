/*
 * Asynchronous start and stop of a WebSocket server; each call returns a Task that the caller can
 * await.
 */
using System.Threading.Tasks;

namespace NorraTor.Comms.WebSockets
{
    internal interface IWebSocketServer
    {
        Task Start();
        Task Stop();
    }
}
