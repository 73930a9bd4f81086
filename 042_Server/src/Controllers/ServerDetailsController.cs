using System.Reflection;
using ApplicationDataDLL;
using log4net;
using ConnectionServiceClient;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Server.Controllers
{
    public class ServerDetails
    {
        [JsonProperty("version")]
        public string Version { get; set; }

        [JsonProperty("establishmentname")]
        public string EstablishmentName { get; set; }
    }
    /// <summary>
    /// Serves the server's display version and licensed establishment name. The authorized
    /// "details" endpoint returns them in a ServerDetails object, whose JSON keys are "version" and
    /// "establishmentname". The static GetServerDetails reads the same two values from the
    /// application data, logs them and returns them as a JObject with the keys "EdPro" and
    /// "EstablishmentName".
    /// </summary>
    public class ServerDetailsController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly clsApplicationData _appData;

        public ServerDetailsController(clsApplicationData appData)
        {
            _appData = appData;
        }

        [ConnectionServiceGet("details", RequiresAuthorization = true)]
        public ApiResponse Details()
        {
            return ApiResponse.Successful(new ServerDetails
            {
                Version = _appData.ApplicationVersionForDisplay,
                EstablishmentName = _appData.Licence.EstablishmentName
            });

        }

        public static JObject GetServerDetails(clsApplicationData appData)
        {
            Log.InfoFormat("GetServerDetails: Details returned: Version: {0}, Establishment name: {1}", appData.ApplicationVersionForDisplay, appData.Licence.EstablishmentName);

            var version = appData.ApplicationVersionForDisplay;
            var establishmentname = appData.Licence.EstablishmentName;

            return new JObject(new JProperty("EdPro", version), new JProperty("EstablishmentName", establishmentname));
        }
    }

}
