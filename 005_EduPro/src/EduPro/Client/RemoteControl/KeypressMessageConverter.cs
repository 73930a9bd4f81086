/*
 * Turns cloud keypress JSON into keyboard messages.
 */
namespace EduPro.Client.RemoteControl
{
    using Newtonsoft.Json;

    public class KeypressMessageConverter
    {
        public static KeyboardMessage Build(CloudKeypress cloudKeypress)
        {
            // Only "keydown" counts as pressed; every other type, unknown ones included, becomes a
            // release.
            bool isDown = cloudKeypress.Type == "keydown";

            return new KeyboardMessage(cloudKeypress.KeyCode, isDown);
        }

        public static CloudRemoteControlMessage ToCloudKeypress(string serialized)
        {
            return JsonConvert.DeserializeObject<CloudRemoteControlMessage>(serialized);
        }
    }
}
