/*
 * Handles thumbnail control messages from the cloud. It finds the desktop session for the header's
 * connection id and pauses it, resumes it or changes its thumbnail size, according to the message
 * type. Failures in parsing the header and failures in handling the message are caught and logged
 * separately. ThumbnailControlMessage describes the JSON shape of the thumbnail object, and the
 * extension class supplies the size check.
 */
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Reflection;
using EduPro.Client.RemoteControl;

namespace Client.RemoteControl
{
    /// <summary>
    /// Matches the JSON shape {"type": ..., "body": {...}} found under the header's thumbnail
    /// property.
    /// </summary>
    public class ThumbnailControlMessage
    {
        [JsonProperty("type")] 
        public string Type { get; set; }
        [JsonProperty("body")] 
        public JObject Body { get; set; }
    }

    public class ThumbnailControlDispatcher : CloudBroadcast.IRoutingToClient
    {
        static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private readonly RemoteControlSessionRepository _remoteControlSessionRepository;

        public ThumbnailControlDispatcher(RemoteControlSessionRepository remoteControlSessionRepository)
        {
            _remoteControlSessionRepository = remoteControlSessionRepository;
        }

        public void Dispatch(JObject header, byte[] payload)
        {
            CloudBroadcast.CloudDispatchHeader cloudDispatchHeader;

            try
            {
                cloudDispatchHeader = header.ToObject<CloudBroadcast.CloudDispatchHeader>();
            }
            catch (Exception)
            {
                Log.ErrorFormat("ThumbnailControlDispatcher: Invalid header: {0}", header);
                return;
            }

            IDesktopSession session;
            // A header whose connection id has no registered session is ignored without logging.
            if (_remoteControlSessionRepository.TryGet(cloudDispatchHeader.Id, out session))
            {
                ProcessThumbnailMessage(header, session);
            }
        }

        private static void ProcessThumbnailMessage(JObject header, IDesktopSession session)
        {
            try
            {
                // A missing thumbnail property, or a body that cannot be converted, throws here
                // and is logged as an invalid message.
                var message = header["thumbnail"].ToObject<ThumbnailControlMessage>();

                // Type matching is exact and case-sensitive. Any other value is logged as unknown
                // and ignored.
                switch (message.Type)
                {
                    case "pause":
                        session.Pause();
                        break;
                    case "resume":
                        session.Resume();
                        break;
                    case "setthumbnailsize":
                        HandleSetThumbnailSize(session, message);
                        break;
                    default:
                        Log.WarnFormat("ThumbnailControlDispatcher: Unknown message: {0}",
                            header);
                        break;
                }
            }
            catch (Exception)
            {
                Log.ErrorFormat("ThumbnailControlDispatcher: Invalid message: {0}", header);
            }
        }

        private static void HandleSetThumbnailSize(IDesktopSession session, ThumbnailControlMessage message)
        {
            // A setthumbnailsize message with no body throws here, and the exception is caught in
            // ProcessThumbnailMessage.
            var size = message.Body.ToObject<ScreenshotSize>();
            if (size.IsValidScreenshotSize())
            {
                session.SetThumbnailSize(size);
            }
            else
            {
                Log.Error($"ThumbnailControlDispatcher: HandleSetThumbnailSize: invalid message: {message}");
            }
        }
    }

    public static class ScreenshotSizeExtensions
    {
        public static bool IsValidScreenshotSize(this ScreenshotSize size)
        {
            // Only a zero width or height is rejected: 320 by 0 fails while 320 by 180 passes. No
            // other bounds are checked.
            return (!(size.Width == 0 || size.Height == 0));
        }
    }
}
