/*
 * A disposable WebRTC relay that sends raw bytes, or text tagged with a WebRtcHeader, to a
 * connection asynchronously. It registers request handlers and reports closed connections through
 * a settable callback that receives the ClientInstance and a string.
 */
using System;
using System.Threading.Tasks;
using EduPro.Client.RemoteControl;

namespace EduPro.Client.WebRtc
{
    public interface IWebRtcRelay : IClientRequestHandler, IDisposable
    {
        Task SendData(string connectionId, byte[] data);
        Task SendMessage(string connectionId, WebRtcHeader header, string message);

        Action<ClientInstance, string> ConnectionClosed { get; set; }
    }
}
