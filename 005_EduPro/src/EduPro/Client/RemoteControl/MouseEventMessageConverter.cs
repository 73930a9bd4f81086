/*
 * Builds a MouseEventMessage from a CloudMouseEvent by copying its type and button fields and
 * splitting its coordinates into an X and a Y dimension. Each dimension pairs the client position
 * with the client size and the remote size on the same axis. ToCloudMouseEventMessage is the
 * earlier JSON step, which deserialises text into a CloudMouseEvent with Newtonsoft.Json.
 */
using System;
using Newtonsoft.Json;

namespace EduPro.Client.RemoteControl
{
    public class MouseEventMessageConverter
    {
        public static MouseEventMessage Build(CloudMouseEvent cloudMouseEvent)
        {
            var data = new MouseEventData
            {
                Type = cloudMouseEvent.Type,
                Button = cloudMouseEvent.Button,
                Buttons = cloudMouseEvent.Buttons,
            };

            var xDimension = new MouseDimension
            {
                PointerPosition = cloudMouseEvent.ClientX,
                BrowserViewSize = cloudMouseEvent.ClientWidth,
                RemoteViewSize = cloudMouseEvent.RemoteWidth
            };
            var yDimension = new MouseDimension
            {
                PointerPosition = cloudMouseEvent.ClientY,
                BrowserViewSize = cloudMouseEvent.ClientHeight,
                RemoteViewSize = cloudMouseEvent.RemoteHeight
            };

            return new MouseEventMessage(data, xDimension, yDimension);
        }

        public static CloudMouseEvent ToCloudMouseEventMessage(string serialized)
        {
            return JsonConvert.DeserializeObject<CloudMouseEvent>(serialized);
        }
    }
}
