/*
 * JSON shapes for remote-control input: an envelope with a type string and a raw JSON body, plus
 * keypress, mouse and scroll payloads whose JSON names come from the Newtonsoft attributes.
 */
namespace EduPro.Client.RemoteControl
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    public class CloudRemoteControlMessage
    {
        [JsonProperty("type")]
        public string Type;

        /// <summary>
        /// Body stays an untyped JObject, so this one envelope class can hold any of the payload
        /// shapes below.
        /// </summary>
        [JsonProperty("body")]
        public JObject Body;
    }

    public class CloudKeypress
    {
        [JsonProperty("type")]
        public string Type;

        [JsonProperty("key")]
        public string Key;

        /// <summary>
        /// KeypressMessageConverter passes on this numeric code, not the Key text.
        /// </summary>
        [JsonProperty("keyCode")]
        public short KeyCode;

        public override string ToString()
        {
            return $"CloudKeypress: '{Key}', Type: '{Type}', Code: '{KeyCode}'";
        }
    }

    /// <summary>
    /// Carries the pointer position together with the client and remote sizes side by side; no
    /// scaling happens in this class.
    /// </summary>
    public class CloudMouseEvent
    {
        [JsonProperty("type")]
        public string Type;

        [JsonProperty("button")]
        public int Button;

        [JsonProperty("buttons")]
        public int Buttons;

        [JsonProperty("clientX")]
        public double ClientX;

        [JsonProperty("clientY")]
        public double ClientY;

        [JsonProperty("clientWidth")]
        public double ClientWidth;

        [JsonProperty("clientHeight")]
        public double ClientHeight;

        [JsonProperty("remoteWidth")]
        public double RemoteWidth;

        [JsonProperty("remoteHeight")]
        public double RemoteHeight;

        /// <summary>
        /// Only Type is printed, whatever the pointer data.
        /// </summary>
        public override string ToString()
        {
            return $"CloudMouseEvent: Type: '{Type}'";
        }
    }

    /// <summary>
    /// Scroll events add RemoteScale and a vertical wheel delta; there is no horizontal delta
    /// field.
    /// </summary>
    public class CloudScrollEvent
    {
        [JsonProperty("type")]
        public string Type;

        [JsonProperty("clientX")]
        public double ClientX;

        [JsonProperty("clientY")]
        public double ClientY;

        [JsonProperty("clientWidth")]
        public double ClientWidth;

        [JsonProperty("clientHeight")]
        public double ClientHeight;

        [JsonProperty("remoteWidth")]
        public double RemoteWidth;

        [JsonProperty("remoteHeight")]
        public double RemoteHeight;

        [JsonProperty("remoteScale")]
        public double RemoteScale;

        [JsonProperty("wheelDeltaY")]
        public int WheelDeltaY;

        public override string ToString()
        {
            return $"CloudScrollEvent: Type: '{Type}'";
        }
    }
}
