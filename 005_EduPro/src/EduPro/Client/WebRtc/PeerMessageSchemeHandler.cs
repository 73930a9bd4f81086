/*
 * Handles requests CEF sends to the registered message scheme, joining the body of each POST into
 * one byte array and passing it to WebRtcBrowser.Route.
 */
using System.Linq;
using System.Reflection;
using CefSharp;
using log4net;

namespace EduPro.Client.WebRtc
{
    public class PeerMessageSchemeHandler : ResourceHandler
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public override bool ProcessRequestAsync(IRequest request, ICallback callback)
        {

            if (request.Method == "POST")
            {
                TryRouteMessage(request);
            }

            // The base handler is called for every method, including after a routing error.
            return base.ProcessRequestAsync(request, callback);
        }

        private static void TryRouteMessage(IRequest request)
        {
            try
            {
                // Element lengths are summed first: elements of 3 and 5 bytes give an 8-byte
                // array, with the second element copied in at offset 3.
                var bytes = new byte[request.PostData.Elements.Select(e => e.Bytes.Length).Sum()];
                var pos = 0;
                foreach (var bs in request.PostData.Elements.Select(e => e.Bytes))
                {
                    System.Array.Copy(bs, 0, bytes, pos, bs.Length);
                    pos += bs.Length;
                }

                WebRtcBrowser.Route(bytes);
            }
            catch (System.Exception ex)
            {
                Log.ErrorFormat("Error while processing message POST from CEF: {0}", ex);
            }
        }
    }
}
