/*
 * Credentials for a remote logon along with the logon system to use.
 */
using Newtonsoft.Json;

namespace SharedDataModels.RemoteLogon
{
    public class LogonParameters
    {
        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("password")]
        public string Password { get; set; }

        /// <summary>
        /// Starts as an empty string rather than null, so callers can concatenate or compare it
        /// without a null check unless the JSON sends null explicitly.
        /// </summary>
        [JsonProperty("domain")]
        public string Domain { get; set; } = "";

        /// <summary>
        /// Nullable, so an omitted loginType stays null instead of defaulting to Windows.
        /// </summary>
        [JsonProperty("loginType")]
        public LoginType? LoginType { get; set; }
    }

    public enum LoginType
    {
        Windows,
        Novell,
        CC3,
    }
}
