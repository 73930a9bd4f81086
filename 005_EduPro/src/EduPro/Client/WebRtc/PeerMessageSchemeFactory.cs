/*
 * Gives CefSharp a scheme handler factory that builds a new PeerMessageSchemeHandler for every
 * request routed to it, so no handler instance is shared between requests.
 */
using CefSharp;

namespace EduPro.Client.WebRtc
{
    public class PeerMessageSchemeFactory : ISchemeHandlerFactory
    {
        public const string Scheme = "http";
        public const string Domain = "message";

        public IResourceHandler Create(IBrowser browser, IFrame frame, string schemeName, IRequest request)
        {
            return new PeerMessageSchemeHandler();
        }
    }
}
