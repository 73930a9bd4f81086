/*
 * Two contracts for a browser-based WebRTC bridge hosted through CefSharp.
 * IEdProJavascriptInterface receives callbacks for created SDP offers, remote description success,
 * data channel open and close, errors, and registration of JavaScript functions. IWebRtcBrowser
 * opens a relay for a response transmitter and closes it again, and exposes remote control and
 * thumbnail dispatchers. Because IWebRtcBrowser extends IClientRequestHandler, it can also
 * register its own handlers on a request pump.
 */
using Client.RemoteControl;
using CefSharp;

namespace EduPro.Client.WebRtc
{
    public interface IEdProJavascriptInterface
    {
        void SdpOfferCreated(string messageId, string sdp);

        void OnDataChannelOpen(string messageId, string connectionId);

        /// <summary>
        /// Pairs a name with a CefSharp IJavascriptCallback that comes from the browser side.
        /// </summary>
        void RegisterFunction(string name, IJavascriptCallback javascriptCallback);

        void RemoteDescriptionSuccess(string messageId);

        void HandleError(string messageId, string error);

        /// <summary>
        /// This callback carries only a connectionId, unlike the others, which carry a messageId.
        /// </summary>
        void OnDataChannelClosed(string connectionId);
    }
    
    public interface IWebRtcBrowser : IClientRequestHandler
    {
        /// <summary>
        /// Returns the relay created for this responder; pass that same relay to Close.
        /// </summary>
        IWebRtcRelay Open(IClientResponseTransmitter responder);

        void Close(IWebRtcRelay relayEngine);

        RemoteControlDispatcher RemoteControlDispatcher { get; }

        ThumbnailControlDispatcher ThumbnailControlDispatcher { get; }
    }
}
