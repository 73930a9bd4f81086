namespace EduPro.Client.RemoteControl
{
    using Newtonsoft.Json.Linq;

    public static class CloudMessageConverter
    {
        public static byte[] ToConsolePayload(CloudRemoteControlMessage message)
        {
            switch (message.Body?["type"]?.Value<string>())
            {
                case "keydown":
                case "keyup":
                    return KeypressMessageConverter.Build(message.Body.ToObject<CloudKeypress>()).Payload;
                case "mousemove":
                case "mousedown":
                case "mouseup":
                    return MouseEventMessageConverter.Build(message.Body.ToObject<CloudMouseEvent>()).Payload;
                case "wheel":
                    return ScrollEventMessageConverter.Build(message.Body.ToObject<CloudScrollEvent>()).Payload;
                default:
                    return null;
            }
        }
    }
}
