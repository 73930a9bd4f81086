/*
 * Builds the Insight connection settings from the 'insight' object of a JSON configuration text
 * and from licence data. Each setting read from JSON falls back to a default when absent or null.
 * server_id and school_name always come from the licence. The returned dictionary always has the
 * same ten string keys.
 */
using ApplicationDataDLL;
using log4net;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Reflection;

namespace Server
{
    public static class JsonConfigurationParser
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public static IDictionary<string,string> Parse(string jsonString, clsLicence2 licence)
        {
            // Parsing is outside the try block, so malformed JSON throws to the caller instead of
            // yielding empty settings.
            var obj = JObject.Parse(jsonString);
            var address = string.Empty;
            var hubPort = string.Empty;
            var apiPort = string.Empty;
            var schoolId = string.Empty;
            var schoolLocation = string.Empty;
            var organisationId = string.Empty;
            var queryPeriodDays = string.Empty;
            var providesCapturesOnly = string.Empty;

            // If the 'insight' object is absent, the first lookup throws before any value is
            // assigned. The catch then leaves every setting as an empty string, so defaults such
            // as 90 days are not applied in that case.
            try
            {
                address = (string)obj["insight"]["address"] ?? "";
                hubPort = (string)obj["insight"]["hub_port"] ?? "";
                apiPort = (string)obj["insight"]["api_port"] ?? "";
                // A missing school_id becomes 'School Key ' followed by the licence activation
                // code.
                schoolId = (string)obj["insight"]["school_id"] ?? "School Key " + licence.ActivationCode;
                schoolLocation = (string)obj["insight"]["school_location"] ?? "";
                organisationId = (string)obj["insight"]["organisation_id"] ?? "";
                // Missing query_period_days and provide_captures_only become '90' and 'true'. Both
                // stay strings for the caller to convert.
                queryPeriodDays = (string)obj["insight"]["query_period_days"] ?? "90";
                providesCapturesOnly = (string)obj["insight"]["provide_captures_only"] ?? "true";
            }
            catch (Exception ex)
            {
                Log.Warn("Invalid configuration file, Insight address and port are set to empty", ex);
            }

            var result = new Dictionary<string, string>
            {
                {"address", address},
                {"hub_port", hubPort },
                {"api_port", apiPort },
                {"server_id", licence.ActivationCode },
                {"school_id", schoolId },
                {"school_name", licence.EstablishmentName},
                {"school_location", schoolLocation },
                {"organisation_id", organisationId },
                { "query_period_days", queryPeriodDays },
                { "provide_captures_only", providesCapturesOnly }
            };
            return result;
        }
    }
}
