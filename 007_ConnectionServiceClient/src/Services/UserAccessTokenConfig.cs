/*
 * Loads token settings from UserAccessTokenConfig.json in the application base directory. If the
 * file is absent, or reading or parsing it fails, it falls back to a default instance. ExpirySecs
 * stays at 3600 unless the JSON supplies an expirysecs property.
 */
using System;
using System.IO;
using System.Reflection;
using log4net;
using Newtonsoft.Json;

namespace ConnectionServiceClient.Services
{
    public class UserAccessTokenConfig
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public static UserAccessTokenConfiguration Read()
        {
            var filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UserAccessTokenConfig.json");
            try
            {
                if (!File.Exists(filePath))
                {
                    return new UserAccessTokenConfiguration();
                }

                var json = File.ReadAllText(filePath);

                Log.InfoFormat("Using user access token configuration from: '{0}'", filePath);

                // Properties missing from the JSON keep their initializer values, so "{}" still
                // yields 3600 seconds.
                return JsonConvert.DeserializeObject<UserAccessTokenConfiguration>(json);
            }
            catch (Exception e)
            {
                // Any failure, including malformed JSON or an I/O error, is logged as a warning
                // with the full exception. It is then handled like a missing file.
                Log.WarnFormat("Error reading configuration file: {0} defaults will be used: {1}", filePath, e);

                return new UserAccessTokenConfiguration();
            }
        }
    }

    public class UserAccessTokenConfiguration
    {
        /// <summary>
        /// Maps the lowercase JSON key expirysecs. The default is one hour in seconds: 1 × 3600 =
        /// 3600.
        /// </summary>
        [JsonProperty("expirysecs")]
        public int ExpirySecs { get; set; } = (int)TimeSpan.FromHours(1).TotalSeconds;
    }
}
