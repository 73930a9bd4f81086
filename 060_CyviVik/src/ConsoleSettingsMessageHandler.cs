using System;
using System.Collections.Generic;
using ApplicationDataDLL;
using Newtonsoft.Json;
using Server;

namespace CyviVik
{
    /// <summary>
    /// The console's option pages (043): the advanced Active Directory and cloud settings they save into the server's
    /// settings, and whether the server's licence covers Insight (a valid licence; none without a licence file).
    /// </summary>
    public class ConsoleSettingsMessageHandler : IMessageHandlerProvider
    {
        private readonly clsApplicationData _appData;

        public ConsoleSettingsMessageHandler(clsApplicationData appData)
        {
            _appData = appData;
        }

        public IDictionary<string, Func<string, string>> GetMessageHandlers() =>
            new Dictionary<string, Func<string, string>>
            {
                { "SAVE_ADVANCED_AD_CONFIG", d => Save(d, _appData.TaltetraSettings.AdvancedActiveDirectorySettings) },
                { "SAVE_CLOUD_CONFIG", d => Save(d, _appData.TaltetraSettings.CloudConfiguration) },
                { "IS_INSIGHT_LICENCED", d => _appData.Licence.ValidLicence ? "true" : "false" }
            };

        private string Save(string json, object settings)
        {
            JsonConvert.PopulateObject(json, settings);
            _appData.SaveSettings();
            return "OK";
        }
    }
}
