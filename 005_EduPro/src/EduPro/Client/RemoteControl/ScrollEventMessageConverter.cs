/*
 * Builds a ScrollEventMessage from a CloudScrollEvent, pairing each client coordinate with the
 * client and remote sizes on the same axis and passing the type and vertical wheel delta straight
 * through. A non-wheel type yields a message whose Payload is null.
 */
using Newtonsoft.Json;

namespace EduPro.Client.RemoteControl
{
    public class ScrollEventMessageConverter
    {
        public static ScrollEventMessage Build(CloudScrollEvent cloudScrollEvent)
        {
            var xDimension = new MouseDimension
            {
                PointerPosition = cloudScrollEvent.ClientX,
                BrowserViewSize = cloudScrollEvent.ClientWidth,
                RemoteViewSize = cloudScrollEvent.RemoteWidth
            };
            var yDimension = new MouseDimension
            {
                PointerPosition = cloudScrollEvent.ClientY,
                BrowserViewSize = cloudScrollEvent.ClientHeight,
                RemoteViewSize = cloudScrollEvent.RemoteHeight
            };

            return new ScrollEventMessage(cloudScrollEvent.Type, cloudScrollEvent.WheelDeltaY, xDimension, yDimension);
        }
    }
}
